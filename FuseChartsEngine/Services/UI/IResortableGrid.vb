Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Services.UI

Public Interface IResortableGrid

    ''' <summary>
    ''' ResortableGridHelper is read-only, while Grid, Popup and Cursor are settable, so the
    ''' assister instance is fixed by the implementation.
    ''' </summary>
    ReadOnly Property ResortableGridHelper As ResortableGridAssister
    Property Grid As DataGrid
    Property Popup As Popup
    Property Cursor As Input.Cursor
    ''' <summary>
    ''' items is a List of Object and position is an Object, so any grid row type can be inserted.
    ''' </summary>
    Sub InsertAt(items As List(Of Object), position As Object)
    Sub ResetDragDrop()

End Interface

End Namespace
