' Lets the user edit a pack's entities and annotations in two grids. A drop-down adds entities of
' a chosen type, row buttons open the details, owners and controllers dialogs, and
' ResortableGridAssister reorders rows by dragging, reaching back through the IResortableGrid
' members. Edit must come first, because the handlers and entry points read the pack it stores.
' EditEntity, EditAnnotation and EditRelationship look an item up by id, select its row and open
' the matching editor. Cell edits and row buttons hand the changed item to the entity or
' annotation service.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports FuseChartsEngine
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Annotations
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.UI
Imports FuseChartsUI.Windows

Namespace Controls
    ''' <summary>
    ''' The pack's entities in a grid (rows dragged into a new order by their handle) beside its
    ''' annotations; every change goes through the entity, annotation and relationship services.
    ''' </summary>
    Public Class EntityEditor
        Implements IEntityEditor, IResortableGrid

        ''' <summary>
        ''' The drop-down's first entry works as a prompt, and choosing it adds nothing.
        ''' </summary>
        Private Const AddEntityText As String = "Add Entity"

        Private ReadOnly _entityService As IEntityService
        Private ReadOnly _annotationService As IAnnotationService
        Private ReadOnly _detailsEditorFactory As Func(Of DetailsEditor)
        Private ReadOnly _ownershipEditorFactory As Func(Of OwnershipEditor)
        Private ReadOnly _controlEditorFactory As Func(Of ControlEditor)
        Private ReadOnly _resortableGridHelper As ResortableGridAssister
        Private _pack As FuseChartsPack

        Public Sub New(entityService As IEntityService, annotationService As IAnnotationService, detailsEditorFactory As Func(Of DetailsEditor), ownershipEditorFactory As Func(Of OwnershipEditor), controlEditorFactory As Func(Of ControlEditor))
            InitializeComponent()
            _entityService = entityService
            _annotationService = annotationService
            _detailsEditorFactory = detailsEditorFactory
            _ownershipEditorFactory = ownershipEditorFactory
            _controlEditorFactory = controlEditorFactory
            ' The prompt is followed by the display text of every EntityType value in enum order;
            ' the change handler turns the chosen text back into its type.
            AddEntityChoice.ItemsSource = {AddEntityText}.Concat([Enum].GetValues(GetType(EntityType)).Cast(Of EntityType).Select(AddressOf EntityTypeConverter.ConvertToString)).ToList()
            AddEntityChoice.SelectedIndex = 0
            DragPopup.PlacementTarget = Me
            ' The assister gets this control, so it can use the grid, popup and cursor through the
            ' interface.
            _resortableGridHelper = New ResortableGridAssister(Me)
        End Sub

#Region "IResortableGrid"
        Public ReadOnly Property ResortableGridHelper As ResortableGridAssister Implements IResortableGrid.ResortableGridHelper
            Get
                Return _resortableGridHelper
            End Get
        End Property

        Public Property Grid As DataGrid Implements IResortableGrid.Grid
            Get
                Return EntityGrid
            End Get
            Set(value As DataGrid)
                EntityGrid = value
            End Set
        End Property

        Public Property Popup As Popup Implements IResortableGrid.Popup
            Get
                Return DragPopup
            End Get
            Set(value As Popup)
                DragPopup = value
            End Set
        End Property

        ''' <summary>
        ''' Maps the interface's cursor onto this control's own cursor. Being private, it can be
        ''' reached only through the interface.
        ''' </summary>
        Private Property GridCursor As Cursor Implements IResortableGrid.Cursor
            Get
                Return Cursor
            End Get
            Set(value As Cursor)
                Cursor = value
            End Set
        End Property

        ''' <summary>
        ''' Moves the dragged entities, in their list order, to just before the target entity.
        ''' </summary>
        Public Sub InsertAt(items As List(Of Object), position As Object) Implements IResortableGrid.InsertAt
            ' Removes the dragged entities first, then inserts them one after another at the
            ' target's index in the shortened list, keeping their list order. The target itself
            ' never moves. For example, dragging B and D onto E in A B C D E gives A C E, with E
            ' at 2, and then A C B D E.
            Dim entities = _pack.EntityList
            Dim target = DirectCast(position, Entity)
            Dim moving = entities.Where(Function(entity) items.Contains(entity) AndAlso entity IsNot target).ToList()
            For Each entity In moving
                entities.Remove(entity)
            Next
            Dim index = entities.IndexOf(target)
            For Each entity In moving
                entities.Insert(index, entity)
                index += 1
            Next
        End Sub

        ''' <summary>
        ''' Closes the popup, restores the default cursor, makes the grid editable again and tells
        ''' the assister to stop dragging.
        ''' </summary>
        Public Sub ResetDragDrop() Implements IResortableGrid.ResetDragDrop
            DragPopup.IsOpen = False
            Cursor = Nothing
            EntityGrid.IsReadOnly = False
            _resortableGridHelper.StopDragging()
        End Sub
#End Region

#Region "IEntityEditor"
        Public Sub Edit(pack As FuseChartsPack) Implements IEntityEditor.Edit
            _pack = pack
            ' The grids are bound to the pack's own lists, not to copies.
            EntityGrid.ItemsSource = pack.EntityList
            AnnotationGrid.ItemsSource = pack.AnnotationList
        End Sub

        Public Sub EditEntity(entityID As String) Implements IEntityEditor.EditEntity
            Dim entity = _pack.EntityList.GetEntityById(entityID)
            If entity Is Nothing Then Return
            SelectRow(EntityGrid, entity)
            EditDetails(entity)
        End Sub

        ''' <summary>
        ''' Selects the annotation's row and asks for its new text, which the chart then shows.
        ''' </summary>
        Public Sub EditAnnotation(annotationID As String) Implements IEntityEditor.EditAnnotation
            Dim annotation = _pack.AnnotationList?.GetAnnotationById(annotationID)
            If annotation Is Nothing Then Return
            SelectRow(AnnotationGrid, annotation)
            ' InputBox returns an empty string on cancel, so cancelling and clearing the text both
            ' leave the annotation unchanged.
            Dim content = Microsoft.VisualBasic.Interaction.InputBox("Text of the annotation:", "Edit annotation", annotation.Content)
            If String.IsNullOrWhiteSpace(content) Then Return
            annotation.Content = content
            ' Refreshes the grid so the row shows the new text before the service is told.
            AnnotationGrid.Items.Refresh()
            _annotationService.UpdateAnnotation(annotation)
        End Sub

        ''' <summary>
        ''' Opens the owners of whichever entity holds the other as an owner, else the controllers
        ''' of whichever the other controls.
        ''' </summary>
        Public Sub EditRelationship(parentID As String, childID As String) Implements IEntityEditor.EditRelationship
            Dim parent = _pack.EntityList.GetEntityById(parentID)
            Dim child = _pack.EntityList.GetEntityById(childID)
            If parent Is Nothing OrElse child Is Nothing Then Return

            ' Ownership is checked before control, and the child as owned before the parent as
            ' owned, so when both hold the owners dialog wins. Ids from a chart line are accepted
            ' in either direction, and when nothing matches no dialog opens.
            If IsOwnedBy(child, parent) Then
                EditOwners(child)
            ElseIf IsOwnedBy(parent, child) Then
                EditOwners(parent)
            ElseIf IsControlledBy(child, parent) Then
                EditControllers(child)
            ElseIf IsControlledBy(parent, child) Then
                EditControllers(parent)
            End If
        End Sub
#End Region

        Private Shared Function IsOwnedBy(owned As Entity, owner As Entity) As Boolean
            ' An entity with no ownership property owns nothing here, so the result is False.
            Return If(owned.GetOwnershipProperty()?.Ownerships.Any(Function(o) o.OwnerEntityId = owner.Id), False)
        End Function

        Private Shared Function IsControlledBy(controlled As Entity, controller As Entity) As Boolean
            Return If(controlled.GetControlProperty()?.Controls.Any(Function(c) c.ControllingEntityId = controller.Id), False)
        End Function

        Private Shared Sub SelectRow(grid As DataGrid, item As Object)
            grid.SelectedItem = item
            grid.ScrollIntoView(item)
        End Sub

        Private Sub EditDetails(entity As Entity)
            _detailsEditorFactory().ShowDialog(entity)
        End Sub

        Private Sub EditOwners(entity As Entity)
            _ownershipEditorFactory().ShowDialog(entity)
        End Sub

        Private Sub EditControllers(entity As Entity)
            _controlEditorFactory().ShowDialog(entity)
        End Sub

        ''' <summary>
        ''' The clicked control's DataContext is its row's item; the cast throws if it is not a T.
        ''' </summary>
        Private Shared Function RowItem(Of T)(sender As Object) As T
            Return DirectCast(DirectCast(sender, FrameworkElement).DataContext, T)
        End Function

        Private Sub AddEntityChoiceChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Ignores the prompt and any choice made before a pack is loaded.
            If AddEntityChoice.SelectedIndex <= 0 OrElse _pack Is Nothing Then Return
            Dim type = DirectCast(New EntityTypeConverter().ConvertBack(AddEntityChoice.SelectedItem, GetType(EntityType), Nothing, Nothing), EntityType)
            ' Going back to the prompt lets the same type be chosen again, and the change this
            ' causes returns at the first check.
            AddEntityChoice.SelectedIndex = 0
            SelectRow(EntityGrid, _entityService.AddEntity(type, _pack.EntityList))
        End Sub

        ''' <summary>
        ''' The edit is committed to the entity after this event, so the update waits for it.
        ''' </summary>
        Private Sub EntityCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
            ' Cancelled edits are ignored.
            If e.EditAction <> DataGridEditAction.Commit Then Return
            Dim entity = DirectCast(e.Row.Item, Entity)
            Dispatcher.BeginInvoke(Sub() _entityService.UpdateEntity(entity))
        End Sub

        Private Sub EntityTypeChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim choice = DirectCast(sender, ComboBox)
            Dim entity = TryCast(choice.DataContext, Entity)
            If entity Is Nothing OrElse choice.SelectedItem Is Nothing Then Return
            Dim type = DirectCast(choice.SelectedItem, EntityType)
            ' Choosing the entity's current type does nothing; any other type is changed and then
            ' passed to an update.
            If type = entity.EntityType Then Return
            _entityService.ChangeEntityType(entity, type)
            _entityService.UpdateEntity(entity)
        End Sub

        Private Sub ShowOnChartClick(sender As Object, e As RoutedEventArgs)
            _entityService.UpdateEntity(RowItem(Of Entity)(sender))
        End Sub

        Private Sub DetailsClick(sender As Object, e As RoutedEventArgs)
            EditDetails(RowItem(Of Entity)(sender))
        End Sub

        Private Sub OwnersClick(sender As Object, e As RoutedEventArgs)
            EditOwners(RowItem(Of Entity)(sender))
        End Sub

        Private Sub ControllersClick(sender As Object, e As RoutedEventArgs)
            EditControllers(RowItem(Of Entity)(sender))
        End Sub

        Private Sub DeleteEntityClick(sender As Object, e As RoutedEventArgs)
            _entityService.DeleteEntity(RowItem(Of Entity)(sender))
        End Sub

        Private Sub AddAnnotationClick(sender As Object, e As RoutedEventArgs)
            ' Does nothing when there is no pack or the pack has no annotation list; otherwise the
            ' new annotation's row is selected.
            If _pack?.AnnotationList Is Nothing Then Return
            SelectRow(AnnotationGrid, _annotationService.AddAnnotation("New Annotation", _pack.AnnotationList))
        End Sub

        Private Sub AnnotationCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
            If e.EditAction <> DataGridEditAction.Commit Then Return
            Dim annotation = DirectCast(e.Row.Item, Annotation)
            Dispatcher.BeginInvoke(Sub() _annotationService.UpdateAnnotation(annotation))
        End Sub

        Private Sub AnnotationShowClick(sender As Object, e As RoutedEventArgs)
            _annotationService.UpdateAnnotation(RowItem(Of Annotation)(sender))
        End Sub

        Private Sub DeleteAnnotationClick(sender As Object, e As RoutedEventArgs)
            _annotationService.DeleteAnnotation(RowItem(Of Annotation)(sender))
        End Sub
    End Class
End Namespace
