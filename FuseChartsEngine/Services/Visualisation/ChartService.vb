Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Annotations
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Entities
Imports System.Text

Namespace Services.Visualisation

    ''' <summary>
    ''' Keeps a Chart in step with its pack. BuildChart rebuilds nodes, lines and containers all at
    ''' once, while the entity and annotation change handlers patch single nodes and report each one
    ''' through NodeChanged.
    ''' </summary>
    Public Class ChartService
        Implements IChartService

        ''' <summary>
        ''' The handlers are subscribed here, so the instance reacts to entity and annotation
        ''' changes as soon as it is constructed; the entity and annotation services must be
        ''' non-null for AddHandler to succeed.
        ''' </summary>
        Public Sub New(entityService As IEntityService,
                       annotationService As IAnnotationService,
                       relationshipService As IRelationshipService,
                       formattingOptionsProvider As IFormattingOptionsProvider)
            _entityService = entityService
            _annotationService = annotationService
            _relationshipService = relationshipService
            _formattingOptionsProvider = formattingOptionsProvider

            AddHandler _entityService.EntityChanged, AddressOf HandleEntityChange
            AddHandler _annotationService.AnnotationChanged, AddressOf HandleAnnotationChange
        End Sub

        Private ReadOnly _entityService As IEntityService
        Private ReadOnly _annotationService As IAnnotationService
        Private ReadOnly _relationshipService As IRelationshipService
        Private ReadOnly _formattingOptionsProvider As IFormattingOptionsProvider


        ''' <summary>
        ''' Applies an entity change to the chart of the entity's pack; when the pack has no chart,
        ''' the change is dropped and no event is raised.
        ''' </summary>
        Private Sub HandleEntityChange(entity As Entity, changeType As IEntityService.ChangeType)
            Dim chart As Chart = GetChartFromEntity(entity)
            If chart Is Nothing Then Exit Sub

            Select Case changeType
                Case IEntityService.ChangeType.Add
                    ' Passing Nothing for the old collections means the added node starts with no
                    ' persisted position, size or styling; any ownership lines or control
                    ' container that AddNode creates go onto the chart, but only the node event is
                    ' raised.
                    Dim node As ChartNode = AddNode(chart, entity, Nothing, Nothing, Nothing)
                    RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Add)
                Case IEntityService.ChangeType.Update
                    ' Nodes are matched on ReferenceId, so an entity's Id must equal the
                    ' ReferenceId of the node built from it.
                    Dim node As ChartNode = GetNodeById(chart, entity.Id)
                    Dim foundEntity As ChartEntityNode = TryCast(node, ChartEntityNode)
                    If foundEntity IsNot Nothing Then
                        foundEntity.Name = entity.Name
                        ' As in AddNode, ShowOnChart and the entity type decide visibility, so
                        ' trustee companies and corporate agents stay hidden.
                        foundEntity.ShowOnMainChart = entity.ShowOnChart And Not (entity.EntityType = EntityType.TrusteeCompany _
                                                                                 Or entity.EntityType = EntityType.CorporateAgent)
                        foundEntity.EntityDetails = GetDetailsForDisplay(entity)
                        ' Draw properties are recomputed from the entity type, while the
                        ' Persisted* layout and styling stay untouched; ownership lines and
                        ' containers are not rebuilt on update.
                        foundEntity.DrawProperties = _
                            _formattingOptionsProvider.GetShapeDrawProperties(entity.EntityType, Nothing)

                        RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Update)
                    ElseIf node IsNot Nothing Then
                        ' A match of the wrong node kind is raised as an error, while no match at
                        ' all is silently ignored.
                        Throw New InvalidOperationException("Node was not an entity node, when it should have been.")
                    End If
                Case IEntityService.ChangeType.Delete
                    Dim node As ChartNode = GetNodeById(chart, entity.Id)
                    ' When no node matches, nothing is removed and no event is raised; otherwise
                    ' the lines and the container that refer to the entity go with its node.
                    If node IsNot Nothing Then
                        chart.ChartNodes.Remove(node)
                        For Each line In chart.ChartLines.Where(Function(l) l.PersistedBeginID = entity.Id Or l.PersistedEndID = entity.Id).ToList()
                            chart.ChartLines.Remove(line)
                        Next
                        For Each cont In chart.ChartContainers.Where(Function(c) c.Child.EntityId = entity.Id).ToList()
                            chart.ChartContainers.Remove(cont)
                        Next
                        RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Delete)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Follows the same flow as HandleEntityChange, applied to annotation nodes.
        ''' </summary>
        Private Sub HandleAnnotationChange(annot As Annotation, changeType As IAnnotationService.ChangeType)
            Dim chart As Chart = GetChartFromAnnotation(annot)
            If chart Is Nothing Then Exit Sub

            Select Case changeType
                Case IAnnotationService.ChangeType.Add
                    ' No old nodes are passed, so the new annotation node gets no persisted
                    ' layout.
                    Dim node As ChartNode = AddNode(chart, annot, Nothing)

                    RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Add)
                Case IAnnotationService.ChangeType.Update
                    Dim node As ChartNode = GetNodeById(chart, annot.Id)
                    Dim foundAnnot As ChartAnnotationNode = TryCast(node, ChartAnnotationNode)

                    If foundAnnot IsNot Nothing Then
                        foundAnnot.Content = annot.Content
                        ' The provider gets no annotation-specific input, so every updated
                        ' annotation receives the same default draw properties.
                        foundAnnot.DrawProperties = _formattingOptionsProvider.GetAnnotationDrawProperties(Nothing)

                        RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Update)
                    ElseIf node IsNot Nothing Then
                        Throw New InvalidOperationException("Node was not an entity node, when it should have been.")
                    End If
                Case IAnnotationService.ChangeType.Delete
                    Dim node As ChartNode = GetNodeById(chart, annot.Id)
                    chart.ChartNodes.Remove(node)
                    RaiseEvent NodeChanged(node, IChartService.NodeChangeType.Delete)
            End Select
        End Sub

        Private Sub HandleRelationshipChange(pack As FuseChartsPack)
            ' Only clears the ShouldBeRebuilt flag on the pack's chart; the chart contents are
            ' left alone.
            pack.Chart.ShouldBeRebuilt = False
        End Sub

        Private Function GetNodeById(chart As Chart, id As String) As ChartNode
            ' Returns the first node whose ReferenceId equals id, or Nothing when none does.
            Return chart.ChartNodes.FirstOrDefault(Function(thisNode) thisNode.ReferenceId = id)
        End Function

        Private Function GetChartFromEntity(entity As Entity) As Chart
            ' Walks from entity to list to pack to chart; a pack without a chart yields Nothing,
            ' which the handlers treat as nothing to update.
            Return entity.EntityList.Pack.Chart
        End Function

        Private Function GetChartFromAnnotation(annot As Annotation) As Chart
            Return annot.AnnotationList.Pack.Chart
        End Function

        Public Function CreateNewChart(pack As FuseChartsPack) As Chart Implements IChartService.CreateNewChart
            ' The new chart is empty. IsPortrait keeps its default, while details, legend and
            ' created text start switched on.
            Return New Chart() With {
                .Pack = pack, .ChartNodes = New ObjectModel.ObservableCollection(Of ChartNode),
                .ChartLines = New ObjectModel.ObservableCollection(Of ChartLine),
                .ChartContainers = New ObjectModel.ObservableCollection(Of ChartContainer),
                .IsCreatedTextEnabled = True, .IsLegendEnabled = True, .ShowDetails = True}
        End Function

        Public Sub BuildChart(chart As Chart) Implements IChartService.BuildChart
            ' The old collections are snapshotted before clearing so that AddNode can look up each
            ' item's persisted layout by id. VB array declarations give the upper bound, so a
            ' Count of 0 gives oldNodes(-1), an empty array, and CopyTo still works.
            Dim oldNodes(chart.ChartNodes.Count - 1) As ChartNode
            Dim oldLines(chart.ChartLines.Count - 1) As ChartLine
            Dim oldContainers(chart.ChartContainers.Count - 1) As ChartContainer
            chart.ChartNodes.CopyTo(oldNodes, 0)
            chart.ChartLines.CopyTo(oldLines, 0)
            chart.ChartContainers.CopyTo(oldContainers, 0)

            chart.ChartNodes.Clear()
            chart.ChartContainers.Clear()
            chart.ChartLines.Clear()

            ' Entities go first, then annotations; each entity node is built together with its
            ' ownership lines and any control container, each matched to its old counterpart.
            For Each entity As Entity In chart.Pack.EntityList
                AddNode(chart, entity, oldNodes, oldLines, oldContainers)
            Next

            For Each annot As Annotation In chart.Pack.AnnotationList
                AddNode(chart, annot, oldNodes)
            Next
        End Sub

        ''' <summary>
        ''' Builds an entity node and carries persisted geometry, colour, border, font and parent
        ''' ids over from the old node with the same ReferenceId; with no old arrays or no match,
        ''' every persisted value is Nothing.
        ''' </summary>
        Private Function AddNode(chart As Chart, entity As Entity, oldNodes As ChartNode(),
                                 oldLines As ChartLine(), oldContainers As ChartContainer()) As ChartNode
            Dim oldNode As ChartEntityNode = TryCast(oldNodes?.FirstOrDefault(
                                                         Function(node) node.ReferenceId = entity.Id), _
                                                     ChartEntityNode)
            ' New node
            Dim newNode As ChartEntityNode = New ChartEntityNode With {
                .EntityId = entity.Id,
                .Name = entity.Name,
                .EntityDetails = GetDetailsForDisplay(entity),
                .DrawProperties = _formattingOptionsProvider.GetShapeDrawProperties(entity.EntityType, Nothing),
                .ShowOnMainChart = Not (entity.EntityType = EntityType.TrusteeCompany _
                                        Or entity.EntityType = EntityType.CorporateAgent),
                .PersistedX = oldNode?.PersistedX,
                .PersistedY = oldNode?.PersistedY,
                .PersistedHeight = oldNode?.PersistedHeight,
                .PersistedWidth = oldNode?.PersistedWidth,
                .PersistedColor = oldNode?.PersistedColor,
                .PersistedBorder = oldNode?.PersistedBorder,
                .PersistedFontProperties = oldNode?.PersistedFontProperties,
                .ParentIds = oldNode?.ParentIds
                }

            ' ShowOnChart set to False always hides the node, on top of the type rule above that
            ' hides trustee companies and corporate agents.
            If Not entity.ShowOnChart Then
                newNode.ShowOnMainChart = False
            End If

            ' Now check if our new node has links to other nodes
            Dim ownershipProp = entity.GetOwnershipProperty
            ' Ownership lines are drawn only for entities shown on the chart, with one line for
            ' every ownership of the property.
            If Not ownershipProp Is Nothing And entity.ShowOnChart Then
                For Each ownership In ownershipProp.Ownerships
                    chart.ChartLines.Add(CreateLine(ownership, oldLines))
                Next
            End If

            ' Defaulting ParentIds and the font lets the filter below and CreateContainer's
            ' AddLast use them without null checks.
            If newNode.ParentIds Is Nothing Then newNode.ParentIds = New LinkedList(Of Tuple(Of String, ChartEntityNode.ParentType, String))

            If newNode.PersistedFontProperties Is Nothing Then newNode.PersistedFontProperties = New FontProperties

            Dim controlProperty = entity.GetControlProperty
            If Not controlProperty Is Nothing Then
                Dim controllingEntities As New List(Of Control)
                ' Intermediary controls are those whose controlling entity is a trustee company or
                ' corporate agent; the query is lazy and is evaluated again each time it is
                ' enumerated.
                Dim intermediaryControls = From x In controlProperty.Controls
                                      Where x.ControllingEntity.EntityType = EntityType.TrusteeCompany _
                                        Or x.ControllingEntity.EntityType = EntityType.CorporateAgent
                ' Keeps only those carried-over parent entries whose third item equals the
                ' ControllingEntityId of one of these intermediary controls; all other entries are
                ' dropped before CreateContainer adds fresh Control entries.
                newNode.ParentIds = New LinkedList(Of Tuple(Of String, ChartEntityNode.ParentType, String)) _
                                    (From x In newNode.ParentIds Where intermediaryControls.FirstOrDefault(Function(y) y.ControllingEntityId = x.Item3) IsNot Nothing)
                For Each item In intermediaryControls
                    controllingEntities.Add(item)
                Next
                ' A container is added for every entity that has a control property, even when no
                ' intermediary control exists and the list is empty.
                chart.ChartContainers.Add(CreateContainer(newNode, controllingEntities, oldContainers))
            End If

            chart.ChartNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' Annotation counterpart of the entity AddNode: it carries persisted layout, colour,
        ''' border and font over from the old node with the same ReferenceId.
        ''' </summary>
        Private Function AddNode(chart As Chart, annot As Annotation, oldNodes As ChartNode()) As ChartNode
            Dim oldNode As ChartAnnotationNode = TryCast(oldNodes?.FirstOrDefault(
                                                         Function(node) node.ReferenceId = annot.Id), _
                                                     ChartAnnotationNode)
            Dim newNode As New ChartAnnotationNode With {
                .AnnotationId = annot.Id,
                .Content = annot.Content,
                .DrawProperties = _formattingOptionsProvider.GetAnnotationDrawProperties(Nothing),
                .ShowOnMainChart = True,
                .PersistedX = oldNode?.PersistedX,
                .PersistedY = oldNode?.PersistedY,
                .PersistedHeight = oldNode?.PersistedHeight,
                .PersistedWidth = oldNode?.PersistedWidth,
                .PersistedColor = oldNode?.PersistedColor,
                .PersistedBorder = oldNode?.PersistedBorder,
                .PersistedFontProperties = oldNode?.PersistedFontProperties
                }
            ' ShowOnMainChart starts True, so the annotation's own ShowOnChart flag is the only
            ' thing that hides it.
            If Not annot.ShowOnChart Then
                newNode.ShowOnMainChart = False
            End If
            If newNode.PersistedFontProperties Is Nothing Then newNode.PersistedFontProperties = New FontProperties
            chart.ChartNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' Wraps one entity node in a container that takes the old container's geometry, and
        ''' records each control as a parent entry on the child, so the child node is modified as a
        ''' side effect.
        ''' </summary>
        Private Function CreateContainer(child As ChartEntityNode,
                                         controls As List(Of Control),
                                         oldContainers As ChartContainer()) As ChartContainer
            ' oldCont starts as an empty container; when old containers are given, it becomes the
            ' match by child EntityId or Nothing, and the ?. reads below then yield Nothing. The
            ' lookup reads Child on every old container.
            Dim oldCont = New ChartContainer()
            If Not oldContainers Is Nothing And Not child Is Nothing Then
                oldCont = oldContainers?.FirstOrDefault(Function(cont) cont.Child.EntityId = child.EntityId)
            End If
            Dim container = New ChartContainer With {
                .Child = child,
                .PersistedX = oldCont?.PersistedX,
                .PersistedY = oldCont?.PersistedY,
                .PersistedHeight = oldCont?.PersistedHeight,
                .PersistedWidth = oldCont?.PersistedWidth
            }
            For Each thisControl As Control In controls
                ' Skips a control whose (controlling id, Control, "Controls") entry already
                ' exists, so a rebuild never duplicates parent entries. For example, if the child
                ' holds ("E7", Control, "Controls"), a control from E7 adds nothing, while one
                ' from E9 appends ("E9", Control, "Controls").
                If child.ParentIds?.FirstOrDefault(Function(id) id.Item1 = thisControl.ControllingEntityId _
                                        And id.Item2 = ChartEntityNode.ParentType.Control _
                                        And id.Item3 = "Controls") Is Nothing Then
                    Dim tup As Tuple(Of String, ChartEntityNode.ParentType, String) _
                        = New Tuple(Of String, ChartEntityNode.ParentType, String) _
                        (thisControl.ControllingEntityId, ChartEntityNode.ParentType.Control, "Controls")
                    child.ParentIds.AddLast(tup)
                End If
            Next
            Return container
        End Function


        ''' <summary>
        ''' Builds the line for one ownership, running from the owned entity to its owner. An old
        ''' line with the same begin and end ids supplies the styling, bend points and anchors.
        ''' </summary>
        Private Function CreateLine(ownership As Ownership, oldLines As ChartLine()) As ChartLine
            Dim ownerId As String = ownership.OwnerEntityId
            Dim ownedId As String = ownership.OwnedEntityId

            Dim oldLine As ChartLine = oldLines?.FirstOrDefault(Function(line) line.PersistedBeginID = ownedId _
                                                                And line.PersistedEndID = ownerId)

            Dim newLine As New ChartLine With {
                .PersistedBeginID = ownedId,
                .PersistedEndID = ownerId,
                .PersistedContent = oldLine?.PersistedContent,
                .PersistedLineColor = oldLine?.PersistedLineColor,
                .PersistedLineMode = oldLine?.PersistedLineMode,
                .PersistedLineType = oldLine?.PersistedLineType,
                .PersistedFontProperties = oldLine?.PersistedFontProperties,
                .PersistedPoints = oldLine?.PersistedPoints,
                .PersistedBeginAnchor = oldLine?.PersistedBeginAnchor,
                .PersistedEndAnchor = oldLine?.PersistedEndAnchor}
            If newLine.PersistedPoints Is Nothing Then newLine.PersistedPoints = New List(Of System.Windows.Point)
            If newLine.PersistedFontProperties Is Nothing Then newLine.PersistedFontProperties = New FontProperties
            ' -1 marks an anchor that has no persisted value.
            If newLine.PersistedBeginAnchor Is Nothing Then newLine.PersistedBeginAnchor = -1
            If newLine.PersistedEndAnchor Is Nothing Then newLine.PersistedEndAnchor = -1
            ' Content is replaced whenever it differs from the raw ownership text. The stored text
            ' has semicolons turned into line breaks, so info such as "50%;Ordinary" is stored as
            ' "50%", a line break, then "Ordinary". That never equals the raw text, so it is reset
            ' from the info on every rebuild.
            Dim newContent As Boolean = newLine.PersistedContent <> $"{ownership.OwnershipInfo}"
            If newLine.PersistedContent Is Nothing Or newContent Then
                ' A Nothing OwnershipInfo interpolates to an empty string, so the content becomes
                ' empty rather than Nothing.
                newLine.PersistedContent = $"{ownership.OwnershipInfo?.Replace(";", vbNewLine)}"
            End If
            Return newLine
        End Function


        ''' <summary>
        ''' Any property not listed reads as False.
        ''' </summary>
        Public Function GetChartState(chart As Chart, prop As ChartStateProperty) As Boolean Implements IChartService.GetChartState
            Select Case prop
                Case ChartStateProperty.ShowDetails
                    Return chart.ShowDetails
                Case ChartStateProperty.IsPortrait
                    Return chart.IsPortrait
                Case ChartStateProperty.IsLegendEnabled
                    Return chart.IsLegendEnabled
                Case ChartStateProperty.IsCreatedTextEnabled
                    Return chart.IsCreatedTextEnabled
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Joins the entity's detail lines, excluding ownership properties, one per line. TrimEnd
        ''' drops the trailing line break and any trailing whitespace, so an entity with no lines
        ''' yields an empty string.
        ''' </summary>
        Public Function GetDetailsForDisplay(entity As Entity) As String
            Dim result As New StringBuilder
            For Each line As String In entity.DetailsLines(Function(prop) prop.Type <> ExtraProperty.PropertyType.Ownership)
                result.Append(line)
                result.Append(vbNewLine)
            Next
            Return result.ToString.TrimEnd()
        End Function

        ''' <summary>
        ''' Any property not listed is ignored and the chart is left unchanged.
        ''' </summary>
        Public Sub SetChartState(ByVal chart As Chart, ByVal prop As ChartStateProperty, value As Boolean) Implements IChartService.SetChartState
            Select Case prop
                Case ChartStateProperty.ShowDetails
                    chart.ShowDetails = value
                Case ChartStateProperty.IsPortrait
                    chart.IsPortrait = value
                Case ChartStateProperty.IsLegendEnabled
                    chart.IsLegendEnabled = value
                Case ChartStateProperty.IsCreatedTextEnabled
                    chart.IsCreatedTextEnabled = value
            End Select
        End Sub

        ''' <summary>
        ''' Replaces the pack's chart with a fresh empty one from CreateNewChart and announces it.
        ''' No nodes, lines or containers are built here, and the previous chart's persisted layout
        ''' is not carried over.
        ''' </summary>
        Public Sub ForceChartRefresh(pack As FuseChartsPack) Implements IChartService.ForceChartRefresh
            pack.Chart = CreateNewChart(pack)
            RaiseEvent ChartUpdated(pack.Chart)
        End Sub

        ''' <summary>
        ''' Raised only by ForceChartRefresh, with the pack's newly created chart.
        ''' </summary>
        Public Event ChartUpdated(chart As Chart) Implements IChartService.ChartUpdated
        ''' <summary>
        ''' Raised once per node that the entity and annotation handlers add, update or delete;
        ''' BuildChart raises none.
        ''' </summary>
        Public Event NodeChanged(node As ChartNode, changeType As IChartService.NodeChangeType) Implements IChartService.NodeChanged
    End Class

End Namespace
