' Edits which entities control a given entity, in a grid of working copies. ShowDialog fills the
' controller choices and the rows, then blocks. Only on OK does it pass the rows that have a
' controller chosen to the relationship service; Cancel leaves the entity untouched.
Imports System.Collections.ObjectModel
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Windows
    ''' <summary>
    ''' Edits an entity's controllers, chosen from the pack's other entities of a type that may
    ''' control it; OK replaces the controllers.
    ''' </summary>
    Public Class ControlEditor
        Private ReadOnly _relationshipService As IRelationshipService
        Private ReadOnly _controls As New ObservableCollection(Of Control)

        Public Sub New(relationshipService As IRelationshipService, owner As Window)
            InitializeComponent()
            Me.Owner = owner
            _relationshipService = relationshipService
        End Sub

        Public Overloads Sub ShowDialog(entity As Entity)
            Dim controlProperty = entity.GetControlProperty()
            Title = $"{controlProperty.PropertyName} of {entity.Name}"
            ' An entity cannot control itself, and only the types listed as valid controllers are
            ' offered.
            ControllerColumn.ItemsSource = entity.EntityList.Where(Function(other) other IsNot entity AndAlso controlProperty.ValidControllerTypes.Contains(other.EntityType)).ToList()
            For Each control In controlProperty.Controls
                ' Each row is a fresh Control carrying only the controller Id, so grid edits
                ' change copies until OK.
                _controls.Add(New Control With {.ControllingEntityId = control.ControllingEntityId})
            Next
            ControllerGrid.ItemsSource = _controls

            If MyBase.ShowDialog() <> True Then Return
            _relationshipService.UpdateControls(entity, _controls.Where(Function(c) c.ControllingEntityId IsNot Nothing).ToList())
        End Sub

        Private Sub RemoveClick(sender As Object, e As RoutedEventArgs)
            Dim selected = TryCast(ControllerGrid.SelectedItem, Control)
            If selected IsNot Nothing Then _controls.Remove(selected)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            ' Commits the row still being edited, so its choice is in _controls before the dialog
            ' closes and the last change is not lost.
            ControllerGrid.CommitEdit(DataGridEditingUnit.Row, True)
            DialogResult = True
        End Sub
    End Class
End Namespace
