' Renders a chart onto the WPF canvas named Page and turns mouse gestures into selection, moving,
' deleting and edit requests. Edit stores the chart, and Redraw asks the chart service to rebuild
' it before Draw clears the page and lays out every element again, refilling the two maps from
' node id and container to drawn element. Chart service, formatting and resource pack events all
' lead to Redraw, while the end of a drag and a click on the empty page call only Draw.
' UpdateChart reads those maps back into the persisted values, and the exports lay the page out at
' its own size before handing it to the printer.
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports FuseChartsEngine
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Exceptions
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Visualisation

Namespace Controls
    ''' <summary>
    ''' Draws a chart on a page with plain WPF shapes and text: entity and annotation nodes, the
    ''' ownership lines between them, frames naming the controllers, a legend and the created text.
    ''' Nodes are selected by a click, moved by dragging and edited by a double-click.
    ''' </summary>
    Public Class DevExpressChartEditor
        Implements IChartEditor

        ''' <summary>
        ''' Layout units at scale 1: nodes are 150 by 64, columns sit 40 apart, rows start 140
        ''' apart, with 40 around the page and 90 above the first row. LayOut scales node sizes and
        ''' gaps but not the margins.
        ''' </summary>
        Private Const NodeWidth As Double = 150
        Private Const NodeHeight As Double = 64
        Private Const ColumnGap As Double = 40
        Private Const RowHeight As Double = 140
        Private Const PageMargin As Double = 40
        Private Const TopMargin As Double = 90
        ''' <summary>
        ''' Each zoom in multiplies the view scale by this and each zoom out divides by it.
        ''' </summary>
        Private Const ZoomStep As Double = 1.25

        Private ReadOnly _chartService As IChartService
        Private ReadOnly _printer As IWpfPrinter
        Private ReadOnly _resourcePackService As IResourcePackService
        Private ReadOnly _productInfoProvider As IProductInfoProvider
        Private ReadOnly _formattingOptionsProvider As IFormattingOptionsProvider
        Private ReadOnly _annotationService As IAnnotationService
        Private ReadOnly _entityService As IEntityService
        ''' <summary>
        ''' Draw refills this map and the container map, and UpdateChart reads the positions and
        ''' sizes back from them.
        ''' </summary>
        Private ReadOnly _nodeElements As New Dictionary(Of String, FrameworkElement)
        Private ReadOnly _containerElements As New Dictionary(Of ChartContainer, FrameworkElement)
        ''' <summary>
        ''' The selection is kept across draws, so a node stays highlighted after a rebuild as long
        ''' as its reference id is still drawn.
        ''' </summary>
        Private ReadOnly _selectedIds As New HashSet(Of String)
        Private _chart As Chart
        ''' <summary>
        ''' The element being dragged, the pointer's page position at mouse down, and the element's
        ''' canvas position at that moment; the element moves by the pointer's offset from the
        ''' start.
        ''' </summary>
        Private _dragged As FrameworkElement
        Private _dragStart As Point
        Private _dragOrigin As Point

        Public Event EntityToBeEdited(chart As Chart, entityId As String) Implements IChartEditor.EntityToBeEdited
        Public Event AnnotationToBeEdited(chart As Chart, annotationId As String) Implements IChartEditor.AnnotationToBeEdited
        Public Event RelationshipToBeEdited(chart As Chart, startID As String, endID As String) Implements IChartEditor.RelationshipToBeEdited

        Public Sub New(chartService As IChartService, printer As IWpfPrinter, resourcePackService As IResourcePackService, productInfoProvider As IProductInfoProvider, formattingOptionsProvider As IFormattingOptionsProvider, annotationService As IAnnotationService, entityService As IEntityService)
            InitializeComponent()
            _chartService = chartService
            _printer = printer
            _resourcePackService = resourcePackService
            _productInfoProvider = productInfoProvider
            _formattingOptionsProvider = formattingOptionsProvider
            _annotationService = annotationService
            _entityService = entityService
            ' Every node change, formatting change or pack change leads to a full rebuild and
            ' draw; ChartUpdated also swaps in the chart it carries, so later redraws use that
            ' one.
            AddHandler _chartService.NodeChanged, Sub(node As ChartNode, changeType As IChartService.NodeChangeType) Redraw()
            AddHandler _chartService.ChartUpdated, Sub(chart As Chart)
                                                       _chart = chart
                                                       Redraw()
                                                   End Sub
            AddHandler _formattingOptionsProvider.FormattingOptionsUpdated, AddressOf Redraw
            AddHandler _resourcePackService.PackChanged, Sub(pack As ResourcePack) Redraw()
        End Sub

        Public Sub Edit(chart As Chart) Implements IChartEditor.Edit
            ' Throws before any state changes, so with an empty entity list the chart and
            ' selection already shown stay as they were.
            If Not chart.Pack.EntityList.Any() Then
                Throw New FuseChartsUiException("Add at least one entity to see the chart.", "Nothing to chart", FuseChartsUiException.ExceptionSeverity.Information)
            End If
            _chart = chart
            _selectedIds.Clear()
            Redraw()
        End Sub

        ''' <summary>
        ''' Rebuilds the chart from its pack, so lines follow relationship edits, and draws it.
        ''' </summary>
        Private Sub Redraw()
            If _chart Is Nothing Then Return
            ' The rebuild runs before every draw, so any change routed through Redraw reaches the
            ' shapes.
            _chartService.BuildChart(_chart)
            Draw()
        End Sub

        Private Sub Draw()
            ' Each draw starts from an empty page; the mouse handlers go with the old elements, so
            ' nothing has to be detached.
            Page.Children.Clear()
            _nodeElements.Clear()
            _containerElements.Clear()
            Dim pack = _resourcePackService.GetDefaultPack()
            ' The page is white when there is no pack, when the pack inverts charts, or when the
            ' brand colour won't parse. Ink is black on white and white on any other colour, and
            ' it is the default for every border, line and text.
            Dim background = If(pack Is Nothing OrElse pack.InvertCharts, Brushes.White, ToBrush(pack.BrandColour, Brushes.White))
            Dim ink = If(background Is Brushes.White, Brushes.Black, Brushes.White)
            Page.Background = background
            Page.Width = If(_chart.IsPortrait, 794, 1123)
            Page.Height = If(_chart.IsPortrait, 1123, 794)

            Dim nodes = _chart.ChartNodes.Where(Function(node) node.ShowOnMainChart).ToList()
            Dim bounds = LayOut(nodes)
            For Each container In _chart.ChartContainers
                DrawContainer(container, bounds, ink)
            Next
            ' A line's own mode comes first, then the pack's line type, then Direct when there is
            ' no pack.
            Dim packLineMode = If(pack?.LineType, LineMode.Direct)
            For Each line In _chart.ChartLines
                DrawLine(line, bounds, ink, background, packLineMode)
            Next
            For Each node In nodes
                ' LayOut gives bounds to every shown node, so this lookup can't miss.
                DrawNode(node, bounds(node.ReferenceId), ink)
            Next
            If _chart.IsLegendEnabled Then DrawLegend(nodes, ink)
            If _chart.IsCreatedTextEnabled Then
                Dim created As New TextBlock With {.Text = $"Created with {_productInfoProvider.ProductName} on {Date.Today:d}", .Foreground = ink, .FontSize = 10}
                Canvas.SetRight(created, PageMargin / 2)
                Canvas.SetBottom(created, PageMargin / 4)
                Page.Children.Add(created)
            End If
            If pack?.BrandLogo?.Content IsNot Nothing Then
                ' The image is loaded from a temporary file path that the resource pack service
                ' gives for the logo resource.
                Dim logo As New Image With {.Source = New BitmapImage(New Uri(_resourcePackService.GetTemporaryResourcePath(pack.BrandLogo))), .Height = 50}
                Canvas.SetRight(logo, PageMargin / 2)
                Canvas.SetTop(logo, PageMargin / 2)
                Page.Children.Add(logo)
            End If
        End Sub

        ''' <summary>
        ''' Nodes keep their persisted place and size. The others are laid out in rows: an owned
        ''' entity one row below its lowest owner, annotations in the row below all entities. A full
        ''' row goes on in a new row below and moves the rows under it down; when the rows don't fit
        ''' on the page, nodes and gaps are drawn smaller until they do.
        ''' </summary>
        Private Function LayOut(nodes As List(Of ChartNode)) As Dictionary(Of String, Rect)
            ' Every shown node starts at level 0. Each pass puts a line's begin node at least one
            ' level below its end node, and nodes.Count passes are enough for a chain through all
            ' the nodes to settle. For example, lines A→B and B→C give C 0, B 1 and A 2. Lines
            ' that don't have both ends shown are ignored. In a cycle the levels keep rising on
            ' every pass, and only the pass count stops them.
            Dim level = nodes.ToDictionary(Function(node) node.ReferenceId, Function(node) 0)
            For pass = 1 To nodes.Count
                For Each line In _chart.ChartLines
                    If level.ContainsKey(line.PersistedBeginID) AndAlso level.ContainsKey(line.PersistedEndID) Then
                        level(line.PersistedBeginID) = Math.Max(level(line.PersistedBeginID), level(line.PersistedEndID) + 1)
                    End If
                Next
            Next
            ' Annotations share one row below the highest level of any node. With no nodes the row
            ' is 0.
            Dim annotationRow = If(level.Any(), level.Values.Max() + 1, 0)
            Dim rowOf = nodes.ToDictionary(Function(node) node.ReferenceId, Function(node) If(TypeOf node Is ChartAnnotationNode, annotationRow, level(node.ReferenceId)))
            ' This counts the nodes in each row number. A row may wrap onto several page lines.
            Dim rowSizes = rowOf.Values.GroupBy(Function(row) row).ToDictionary(Function(group) group.Key, Function(group) group.Count())

            Dim scale = 1.0
            Dim columns As Integer
            Do
                ' This is how many node widths fit across the page with one fewer gap than nodes,
                ' and it is never less than 1. Portrait at scale 1 gives (794 − 80 + 40) / 190 =
                ' 3.97, so 3 columns. It is worked out again on every pass, because smaller nodes
                ' let more fit.
                columns = Math.Max(1, CInt(Math.Floor((Page.Width - 2 * PageMargin + ColumnGap * scale) / ((NodeWidth + ColumnGap) * scale))))
                Dim lines = rowSizes.Values.Sum(Function(count) (count + columns - 1) \ columns)
                ' The wrapped lines fit when the top margin plus the scaled span from the first
                ' line's top to the last line's bottom stays within the page height less the
                ' bottom margin. Portrait at scale 1 gives 90 + (n − 1) × 140 + 64 ≤ 1083, so up
                ' to 7 lines fit. If they don't fit, the scale shrinks by 10% and the loop tries
                ' again.
                If TopMargin + ((lines - 1) * RowHeight + NodeHeight) * scale <= Page.Height - PageMargin Then Exit Do
                scale *= 0.9
            Loop
            Dim firstLine As New Dictionary(Of Integer, Integer)
            Dim nextLine = 0
            For Each row In rowSizes.Keys.OrderBy(Function(key) key)
                firstLine(row) = nextLine
                nextLine += (rowSizes(row) + columns - 1) \ columns
            Next

            Dim bounds As New Dictionary(Of String, Rect)
            Dim rowCounts As New Dictionary(Of Integer, Integer)
            ' Nodes take their row's slots in list order: slot Mod columns gives the column, and
            ' slot \ columns gives the extra line within the row. Each persisted value replaces
            ' only its own computed value, and persisted values are not scaled.
            For Each node In nodes
                Dim row = rowOf(node.ReferenceId)
                Dim slot = If(rowCounts.ContainsKey(row), rowCounts(row), 0)
                rowCounts(row) = slot + 1
                bounds(node.ReferenceId) = New Rect(
                    If(node.PersistedX, PageMargin + (slot Mod columns) * (NodeWidth + ColumnGap) * scale),
                    If(node.PersistedY, TopMargin + (firstLine(row) + slot \ columns) * RowHeight * scale),
                    If(node.PersistedWidth, NodeWidth * scale),
                    If(node.PersistedHeight, NodeHeight * scale))
            Next
            Return bounds
        End Function

        ''' <summary>
        ''' Persisted node colours come before the shape draw properties, which come before the
        ''' white and ink defaults. A selected node gets a thicker blue border in place of its own.
        ''' </summary>
        Private Sub DrawNode(node As ChartNode, bounds As Rect, ink As Brush)
            Dim props = node.DrawProperties
            Dim font = node.PersistedFontProperties
            Dim selected = _selectedIds.Contains(node.ReferenceId)
            Dim shape As Shape
            Select Case props?.ShapeType
                Case ShapeType.Ellipse
                    shape = New Ellipse
                Case ShapeType.RoundedRectangle
                    shape = New Rectangle With {.RadiusX = 12, .RadiusY = 12}
                Case Else
                    shape = New Rectangle
            End Select
            shape.Fill = ToBrush(If(node.PersistedColor, props?.FillColour), Brushes.White)
            shape.Stroke = If(selected, Brushes.DodgerBlue, ToBrush(If(node.PersistedBorder, props?.BorderColour), ink))
            shape.StrokeThickness = If(selected, 3, 1.5)

            Dim text As New TextBlock With {
                .TextAlignment = TextAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(8),
                .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center,
                .Foreground = ToBrush(If(font?.PersistedFontColor, props?.TextColour), ink)}
            ' The font size is set only when it is positive, so 0 keeps the default. Style and
            ' weight are set whenever font properties exist.
            If font IsNot Nothing Then
                If Not String.IsNullOrEmpty(font.PersistedFont) Then text.FontFamily = New FontFamily(font.PersistedFont)
                If font.PersistedFontSize > 0 Then text.FontSize = font.PersistedFontSize
                text.FontStyle = font.PersistedFontStyle
                text.FontWeight = font.PersistedFontWeight
            End If
            Dim entityNode = TryCast(node, ChartEntityNode)
            If entityNode IsNot Nothing Then
                text.Inlines.Add(New Bold(New Run(entityNode.Name)))
                If _chart.ShowDetails AndAlso Not String.IsNullOrEmpty(entityNode.EntityDetails) Then
                    text.Inlines.Add(New LineBreak())
                    ' Details are shown at 80% of the node's font size, read after any persisted
                    ' size has been applied.
                    text.Inlines.Add(New Run(entityNode.EntityDetails) With {.FontSize = text.FontSize * 0.8})
                End If
            Else
                ' Any node that is not an entity node is cast as an annotation node.
                text.Text = DirectCast(node, ChartAnnotationNode).Content
            End If

            ' Tag carries the node, so the mouse handlers and UpdateChart can get from an element
            ' back to its node. The shape and text share one Grid cell, so the text sits centred
            ' over the shape.
            Dim element As New Grid With {.Width = bounds.Width, .Height = bounds.Height, .Tag = node, .Cursor = Cursors.Hand}
            element.Children.Add(shape)
            element.Children.Add(text)
            Canvas.SetLeft(element, bounds.X)
            Canvas.SetTop(element, bounds.Y)
            AddHandler element.MouseLeftButtonDown, AddressOf NodeMouseDown
            AddHandler element.MouseMove, AddressOf NodeMouseMove
            AddHandler element.MouseLeftButtonUp, AddressOf NodeMouseUp
            Page.Children.Add(element)
            ' Reference ids must be unique among shown nodes, because LayOut's ToDictionary throws
            ' on a duplicate before this point.
            _nodeElements(node.ReferenceId) = element
        End Sub

        ''' <summary>
        ''' A line runs from the owned entity (begin) to its owner (end), from the facing edges of
        ''' the two nodes, straight or squared.
        ''' </summary>
        Private Sub DrawLine(line As ChartLine, bounds As Dictionary(Of String, Rect), ink As Brush, background As Brush, packLineMode As LineMode)
            ' Skips lines whose ends are hidden or have no bounds.
            If Not bounds.ContainsKey(line.PersistedBeginID) OrElse Not bounds.ContainsKey(line.PersistedEndID) Then Return
            Dim owned = bounds(line.PersistedBeginID)
            Dim owner = bounds(line.PersistedEndID)
            ' Equal tops count as below, so nodes in one row join from the owned node's top edge
            ' to the owner's bottom edge. For example, an owned node at Y 230 and an owner at Y
            ' 90, both 64 high, give a start at 230, a finish at 154 and a middle at 192.
            Dim ownedIsBelow = owned.Top >= owner.Top
            Dim start As New Point(owned.X + owned.Width / 2, If(ownedIsBelow, owned.Top, owned.Bottom))
            Dim finish As New Point(owner.X + owner.Width / 2, If(ownedIsBelow, owner.Bottom, owner.Top))
            Dim middle = (start.Y + finish.Y) / 2
            ' A squared line goes vertically to the middle height, across, then vertically to the
            ' finish.
            Dim points = If(If(line.PersistedLineMode, packLineMode) = LineMode.Square,
                New PointCollection From {start, New Point(start.X, middle), New Point(finish.X, middle), finish},
                New PointCollection From {start, finish})

            Dim polyline As New Polyline With {
                .Points = points, .Stroke = ToBrush(line.PersistedLineColor, ink), .Cursor = Cursors.Hand,
                .StrokeThickness = If(line.PersistedLineType = LineType.Bold, 3, 1.5)}
            If line.PersistedLineType = LineType.Dotted Then polyline.StrokeDashArray = New DoubleCollection From {2, 2}
            AddHandler polyline.MouseLeftButtonDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                                         ' Marked as handled so the click goes no further up
                                                         ' the element tree.
                                                         e.Handled = True
                                                         RaiseEvent RelationshipToBeEdited(_chart, line.PersistedBeginID, line.PersistedEndID)
                                                     End Sub
            Page.Children.Add(polyline)

            If Not String.IsNullOrEmpty(line.PersistedContent) Then
                ' The label's background matches the page, so it hides the line under the text.
                ' Measuring at infinite size gives the label's natural size, which is used to
                ' centre it on the midpoint of the line.
                Dim label As New TextBlock With {.Text = line.PersistedContent, .Foreground = ink, .Background = background, .FontSize = 11, .TextAlignment = TextAlignment.Center}
                label.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                Canvas.SetLeft(label, (start.X + finish.X - label.DesiredSize.Width) / 2)
                Canvas.SetTop(label, middle - label.DesiredSize.Height / 2)
                Page.Children.Add(label)
            End If
        End Sub

        ''' <summary>
        ''' A frame around the child naming the controllers in its control entries, such as the
        ''' trustee company of a trust.
        ''' </summary>
        Private Sub DrawContainer(container As ChartContainer, bounds As Dictionary(Of String, Rect), ink As Brush)
            Dim child = container.Child
            If child Is Nothing OrElse Not bounds.ContainsKey(child.EntityId) Then Return
            Dim entities = _chart.Pack.EntityList
            ' Collects the names of the entities in the child's control entries. Ids that don't
            ' resolve to an entity are dropped, and with no names left no frame is drawn.
            Dim controllers = child.ParentIds.Where(Function(parent) parent.Item2 = ChartEntityNode.ParentType.Control).
                Select(Function(parent) entities.GetEntityById(parent.Item1)?.Name).Where(Function(name) name IsNot Nothing).ToList()
            If controllers.Count = 0 Then Return

            Dim rect = bounds(child.EntityId)
            ' The frame reaches 10 beyond the node on each side, 30 above it and 10 below it,
            ' which leaves room for the caption above the node. The caption is cut with an
            ' ellipsis when it is wider than the frame.
            Dim frame As New Grid With {.Width = rect.Width + 20, .Height = rect.Height + 40}
            frame.Children.Add(New Rectangle With {.Stroke = ink, .StrokeThickness = 1, .StrokeDashArray = New DoubleCollection From {4, 2}})
            frame.Children.Add(New TextBlock With {
                .Text = $"{entities.GetEntityById(child.EntityId)?.ControlTypeDescription}: {String.Join(", ", controllers)}",
                .Foreground = ink, .FontSize = 11, .Margin = New Thickness(6, 4, 6, 0), .TextTrimming = TextTrimming.CharacterEllipsis})
            Canvas.SetLeft(frame, rect.X - 10)
            Canvas.SetTop(frame, rect.Y - 30)
            Page.Children.Add(frame)
            ' Kept so that UpdateChart can write the frame's geometry onto the container.
            _containerElements(container) = frame
        End Sub

        Private Sub DrawLegend(nodes As List(Of ChartNode), ink As Brush)
            ' Builds one row for each distinct entity type among shown entity nodes, sorted by
            ' enum value; nodes whose entity is not in the pack are left out.
            Dim types = nodes.OfType(Of ChartEntityNode).
                Select(Function(node) _chart.Pack.EntityList.GetEntityById(node.EntityId)).Where(Function(entity) entity IsNot Nothing).
                Select(Function(entity) entity.EntityType).Distinct().OrderBy(Function(type) type).ToList()
            Dim legend As New StackPanel
            For Each type In types
                Dim props = _formattingOptionsProvider.GetShapeDrawProperties(type, _chart.Pack)
                ' Rounded rectangles appear in the legend as plain rectangles.
                Dim swatch As Shape = If(props.ShapeType = ShapeType.Ellipse, New Ellipse, New Rectangle)
                swatch.Width = 18
                swatch.Height = 12
                swatch.Fill = ToBrush(props.FillColour, Brushes.White)
                swatch.Stroke = ToBrush(props.BorderColour, ink)
                Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 2)}
                row.Children.Add(swatch)
                row.Children.Add(New TextBlock With {.Text = EntityTypeConverter.ConvertToString(type), .Foreground = ink, .FontSize = 11, .Margin = New Thickness(6, 0, 0, 0)})
                legend.Children.Add(row)
            Next
            Dim border As New Border With {.Child = legend, .BorderBrush = ink, .BorderThickness = New Thickness(1), .Padding = New Thickness(6)}
            Canvas.SetLeft(border, PageMargin / 2)
            Canvas.SetBottom(border, PageMargin / 2)
            Page.Children.Add(border)
        End Sub

        Private Shared Function ToBrush(hex As String, fallback As Brush) As Brush
            If String.IsNullOrWhiteSpace(hex) Then Return fallback
            ' A colour string that raises FormatException gets the fallback, the same as a blank
            ' one.
            Try
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(hex), Color))
            Catch ex As FormatException
                Return fallback
            End Try
        End Function

#Region "Selection and dragging"
        Private Sub NodeMouseDown(sender As Object, e As MouseButtonEventArgs)
            Dim element = DirectCast(sender, FrameworkElement)
            Dim node = DirectCast(element.Tag, ChartNode)
            e.Handled = True
            ' A double-click raises the edit event for the node's kind and starts no drag.
            If e.ClickCount = 2 Then
                If TypeOf node Is ChartEntityNode Then
                    RaiseEvent EntityToBeEdited(_chart, node.ReferenceId)
                Else
                    RaiseEvent AnnotationToBeEdited(_chart, node.ReferenceId)
                End If
                Return
            End If
            ' Without Ctrl the selection is replaced; with Ctrl the node is added. The highlight
            ' appears at the next draw, which mouse up triggers.
            If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then _selectedIds.Clear()
            _selectedIds.Add(node.ReferenceId)
            _dragged = element
            _dragStart = e.GetPosition(Page)
            _dragOrigin = New Point(Canvas.GetLeft(element), Canvas.GetTop(element))
            ' Mouse capture keeps move and up events on this element even when the pointer leaves
            ' it.
            element.CaptureMouse()
        End Sub

        Private Sub NodeMouseMove(sender As Object, e As MouseEventArgs)
            ' Only the element that took the mouse down follows the pointer.
            If _dragged IsNot sender Then Return
            Dim position = e.GetPosition(Page)
            Canvas.SetLeft(_dragged, _dragOrigin.X + position.X - _dragStart.X)
            Canvas.SetTop(_dragged, _dragOrigin.Y + position.Y - _dragStart.Y)
        End Sub

        Private Sub NodeMouseUp(sender As Object, e As MouseButtonEventArgs)
            If _dragged IsNot sender Then Return
            _dragged.ReleaseMouseCapture()
            Dim node = DirectCast(_dragged.Tag, ChartNode)
            node.PersistedX = Canvas.GetLeft(_dragged)
            node.PersistedY = Canvas.GetTop(_dragged)
            _dragged = Nothing
            ' Draw without a rebuild puts the node at the position just persisted and shows the
            ' selection; the old element is replaced, which is why the drag reference was cleared
            ' first.
            Draw()
        End Sub

        Private Sub PageMouseDown(sender As Object, e As MouseButtonEventArgs)
            ' A click on the empty page redraws only when there was a selection to clear.
            If _chart Is Nothing OrElse _selectedIds.Count = 0 Then Return
            _selectedIds.Clear()
            Draw()
        End Sub

        Public Sub RequestDeleteSelectedNodes() Implements IChartEditor.RequestDeleteSelectedNodes
            If _chart Is Nothing Then Return
            ' Loops over a copy of the ids. An id is looked up as an entity first, so an id that
            ' matches both an entity and an annotation deletes only the entity.
            For Each id In _selectedIds.ToList()
                Dim entity = _chart.Pack.EntityList.GetEntityById(id)
                Dim annotation = _chart.Pack.AnnotationList?.GetAnnotationById(id)
                If entity IsNot Nothing Then
                    _entityService.DeleteEntity(entity)
                ElseIf annotation IsNot Nothing Then
                    _annotationService.DeleteAnnotation(annotation)
                End If
            Next
            _selectedIds.Clear()
            Redraw()
        End Sub
#End Region

        ''' <summary>
        ''' Writes the drawn layout into the chart's persisted values and redraws it.
        ''' </summary>
        Public Sub UpdateChart(Optional zoom As Boolean = True) Implements IChartEditor.UpdateChart
            If _chart Is Nothing Then Return
            ' Reads the elements from the last draw before Redraw, because Draw clears these maps.
            For Each element In _nodeElements.Values
                Dim node = DirectCast(element.Tag, ChartNode)
                node.PersistedX = Canvas.GetLeft(element)
                node.PersistedY = Canvas.GetTop(element)
                node.PersistedWidth = element.Width
                node.PersistedHeight = element.Height
            Next
            For Each pair In _containerElements
                pair.Key.PersistedX = Canvas.GetLeft(pair.Value)
                pair.Key.PersistedY = Canvas.GetTop(pair.Value)
                pair.Key.PersistedWidth = pair.Value.Width
                pair.Key.PersistedHeight = pair.Value.Height
            Next
            Redraw()
            If zoom Then FitPage()
        End Sub

        Private Sub FitPage()
            ' Skips fitting until the viewer has a size.
            If Viewer.ViewportWidth <= 0 OrElse Viewer.ViewportHeight <= 0 Then Return
            ' Leaves 20 on each side and takes the smaller of the two ratios, so the whole page
            ' shows. For example, a 900 by 700 viewport with a landscape page gives min(860/1123,
            ' 660/794) ≈ 0.766.
            SetZoom(Math.Min((Viewer.ViewportWidth - 40) / Page.Width, (Viewer.ViewportHeight - 40) / Page.Height))
        End Sub

        Private Sub SetZoom(scale As Double)
            Zoom.ScaleX = scale
            Zoom.ScaleY = scale
        End Sub

        Public Sub ZoomIn() Implements IChartEditor.ZoomIn
            ' Zooming starts from the current scale and has no upper or lower limit.
            SetZoom(Zoom.ScaleX * ZoomStep)
        End Sub

        Public Sub ZoomOut() Implements IChartEditor.ZoomOut
            SetZoom(Zoom.ScaleX / ZoomStep)
        End Sub

        Public Sub ResetZoom() Implements IChartEditor.ResetZoom
            SetZoom(1)
        End Sub

        Public Sub SetChartState(chart As Chart, prop As ChartStateProperty, value As Boolean) Implements IChartEditor.SetChartState
            ' Redraws after the state changes, so the rebuilt chart shows the new state.
            _chartService.SetChartState(chart, prop, value)
            Redraw()
        End Sub

        ''' <summary>
        ''' The page laid out at its own size, so an export has what Draw put on it, on screen or not.
        ''' </summary>
        Private Function LaidOutPage() As Canvas
            Page.Measure(New Size(Page.Width, Page.Height))
            Page.Arrange(New Rect(0, 0, Page.Width, Page.Height))
            Return Page
        End Function

        ''' <summary>
        ''' Each export lays out the page first and passes the current chart with it to the printer.
        ''' </summary>
        Public Function ExportToPdf() As Boolean Implements IChartEditor.ExportToPdf
            Return _printer.ExportToPdf(LaidOutPage(), _chart)
        End Function

        Public Sub ExportToImage() Implements IChartEditor.ExportToImage
            _printer.ExportToPng(LaidOutPage(), _chart)
        End Sub

        Public Sub ExportToClipboard() Implements IChartEditor.ExportToClipboard
            _printer.ExportToClipboard(LaidOutPage(), _chart)
        End Sub
    End Class
End Namespace
