Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports FuseChartsEngine.Services.UI

''' <summary> 
''' A class to manage the dragging of rows on a grid 
''' </summary> 
Public Class ResortableGridAssister
    ''' <summary>
    ''' Items being dragged. The list is cleared after a drop, on any mouse move without an active
    ''' drag, and when editing stops.
    ''' </summary>
    Private Property _itemsSelected As New List(Of Object)
    Private Property _isDragging As Boolean = False
    Private Property _isEditing As Boolean = False
    Private Property _parent As IResortableGrid

    ''' <summary>
    ''' If the parent's Grid is Nothing at this point, no handlers are attached and AddGridHandlers
    ''' must be called later. Calling it twice attaches every handler twice.
    ''' </summary>
    Public Sub New(parent As IResortableGrid)
        _parent = parent
        ' Hook into events 
        AddGridHandlers()
    End Sub

    Public Sub AddGridHandlers()
        If (_parent.Grid Is Nothing) Then
            Return
        End If
        AddHandler _parent.Grid.MouseLeftButtonUp, AddressOf MouseLeftButtonUp
        AddHandler _parent.Grid.PreviewMouseLeftButtonDown, AddressOf MouseLeftButtonDown
        AddHandler _parent.Grid.MouseMove, AddressOf MouseMove
        AddHandler _parent.Grid.BeginningEdit, AddressOf OnBeginEdit
        AddHandler _parent.Grid.CellEditEnding, AddressOf OnEndEdit
    End Sub
    Public Sub RemoveGridHandlers()
        If (_parent.Grid Is Nothing) Then
            Return
        End If
        RemoveHandler _parent.Grid.MouseLeftButtonUp, AddressOf MouseLeftButtonUp
        RemoveHandler _parent.Grid.PreviewMouseLeftButtonDown, AddressOf MouseLeftButtonDown
        RemoveHandler _parent.Grid.MouseMove, AddressOf MouseMove
        RemoveHandler _parent.Grid.BeginningEdit, AddressOf OnBeginEdit
        RemoveHandler _parent.Grid.CellEditEnding, AddressOf OnEndEdit
    End Sub
    ''' <summary>
    ''' This is wired to the Preview event, so it runs before the grid's own handling. A drag starts
    ''' only when the press lands on a TextBlock whose type is exactly TextBlock and whose text is
    ''' the "☰" handle glyph.
    ''' </summary>
    Public Sub MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If (_isEditing) Then
            'We are editing a cell. Bail.
            Return
        End If
        If e.OriginalSource.GetType Is GetType(TextBlock) Then
            Dim textBlock As TextBlock = e.OriginalSource
            If (textBlock.Text = "☰") Then
                Try
                    ' Get the current row 
                    Dim row = VisualObjectDependencyHelper.TryFindFromPoint(Of DataGridRow)(sender, e.GetPosition(_parent.Grid))
                    If row Is Nothing OrElse row.IsEditing Then
                        ' Not on a row. Bail.  
                        Return
                    End If
                    ' We have a populated item 

                    _isDragging = True
                    Dim grid = DirectCast(sender, DataGrid)
                    _itemsSelected.Clear()
                    ' The grid's current selection is dragged as a group. If nothing is selected,
                    ' only the row under the pointer is dragged.
                    _itemsSelected.AddRange(grid.SelectedItems.Cast(Of Object))
                    If (_itemsSelected.Count = 0) Then
                        _itemsSelected.Add(row.DataContext)
                    End If
                Catch ex As Exception
                    ' Dunno why something would happen here, but have seen an error at this point, so needs trys.  
                End Try
            End If
        End If
    End Sub
    Public Sub MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If (_isDragging) Then

            ' Releasing outside any row does nothing here. The next mouse move with the button up
            ' clears the dragged items.
            Dim target = VisualObjectDependencyHelper.TryFindFromPoint(Of DataGridRow)(sender, e.GetPosition(_parent.Grid))
            If (target IsNot Nothing) Then
                ' All good, so map
                _parent.InsertAt(_itemsSelected, target.DataContext)
                _parent.ResetDragDrop()
                _itemsSelected.Clear()
            End If
        End If
    End Sub
    Public Sub MouseMove(sender As Object, e As MouseEventArgs)
        ' This branch also runs on every ordinary hover. It resets the parent and empties the list
        ' but leaves the dragging flag as it is.
        If Not _isDragging OrElse (e.LeftButton <> MouseButtonState.Pressed) Then

            _parent.ResetDragDrop()
            _itemsSelected.Clear()
            Return
        End If

        ' On the first move of a drag, the popup opens and the grid becomes read-only so cells
        ' cannot start editing while the pointer moves.
        If Not _parent.Popup.IsOpen Then
            _parent.Grid.IsReadOnly = True
            _parent.Popup.IsOpen = True
        End If

        ' The popup is placed at the pointer, measured relative to the parent, using its current
        ' rendered size. The cursor is hidden so the popup takes its place.
        Dim size = New Size(_parent.Popup.ActualWidth, _parent.Popup.ActualHeight)
        Dim p = e.GetPosition(_parent)
        _parent.Popup.PlacementRectangle = New Rect(p, size)
        _parent.Cursor = Cursors.None
        Dim itemUnderCursor = VisualObjectDependencyHelper.TryFindFromPoint(Of DataGridRow)(_parent.Grid, e.GetPosition(_parent.Grid))

        ' While the pointer is over a row, the grid's selection is replaced by the dragged items.
        ' Leaving the rows resets the parent.
        If (itemUnderCursor IsNot Nothing) Then
            ' Select items we want to move. It is ok to have items selected in the Gui, but we don't want to confuse users. 
            _parent.Grid.SelectedItems.Clear()
            _itemsSelected.ForEach(Sub(x) _parent.Grid.SelectedItems.Add(x))
        Else
            _parent.ResetDragDrop()
        End If
    End Sub

    ''' <summary>
    ''' While the editing flag is set, MouseLeftButtonDown returns at once, so no new drag can
    ''' begin. An edit that starts mid-drag resets the parent.
    ''' </summary>
    Public Sub OnBeginEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        StartEditing()
        If (_isDragging) Then
            _parent.ResetDragDrop()
        End If
    End Sub
    Public Sub OnEndEdit(sender As Object, e As DataGridCellEditEndingEventArgs)
        StopEditing()
    End Sub

    Public Sub StartEditing()
        _isEditing = True
    End Sub
    ''' <summary>
    ''' Also clears any dragged items captured before the edit.
    ''' </summary>
    Public Sub StopEditing()
        _isEditing = False
        _itemsSelected.Clear()
    End Sub

    ''' <summary>
    ''' Sets the same flag that a press on the handle glyph sets.
    ''' </summary>
    Public Sub StartDragging()
        _isDragging = True
    End Sub

    Public Sub StopDragging()
        _isDragging = False
        _itemsSelected.Clear()
    End Sub

    ''' <summary>
    ''' Exposes the flags so the parent can check the current state.
    ''' </summary>
    Public Function IsEditing() As Boolean
        Return _isEditing
    End Function

    Public Function IsDragging() As Boolean
        Return _isDragging
    End Function


End Class
