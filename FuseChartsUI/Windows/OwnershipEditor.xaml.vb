' Copies the entity's ownerships into an observable list bound to the grid, so the user edits
' copies and the entity is untouched until OK. On OK the pending row edit is committed, rows with
' no owner chosen are dropped and the rest are handed to the relationship service in one call.
' Cancel simply discards the copies.
Imports System.Collections.ObjectModel
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Windows
    ''' <summary>
    ''' Edits an entity's owners, each with its info text (e.g. "50%"), chosen from the pack's
    ''' other entities of a type that may own it; OK replaces the owners.
    ''' </summary>
    Public Class OwnershipEditor
        Private ReadOnly _relationshipService As IRelationshipService
        Private ReadOnly _ownerships As New ObservableCollection(Of Ownership)

        Public Sub New(relationshipService As IRelationshipService, owner As Window)
            InitializeComponent()
            Me.Owner = owner
            _relationshipService = relationshipService
        End Sub

        Public Overloads Sub ShowDialog(entity As Entity)
            Dim ownershipProperty = entity.GetOwnershipProperty()
            Title = $"{ownershipProperty.PropertyName} of {entity.Name}"
            ' Candidate owners exclude the entity itself and any type the ownership property does
            ' not accept; the list is fixed when the dialog opens.
            OwnerColumn.ItemsSource = entity.EntityList.Where(Function(other) other IsNot entity AndAlso ownershipProperty.ValidOwnerTypes.Contains(other.EntityType)).ToList()
            For Each ownership In ownershipProperty.Ownerships
                _ownerships.Add(New Ownership With {.OwnerEntityId = ownership.OwnerEntityId, .OwnershipInfo = ownership.OwnershipInfo})
            Next
            OwnerGrid.ItemsSource = _ownerships

            If MyBase.ShowDialog() <> True Then Return
            ' A row added in the grid but never given an owner has OwnerEntityId Nothing and is
            ' left out.
            _relationshipService.UpdateOwnerships(entity, _ownerships.Where(Function(o) o.OwnerEntityId IsNot Nothing).ToList())
        End Sub

        Private Sub RemoveClick(sender As Object, e As RoutedEventArgs)
            Dim selected = TryCast(OwnerGrid.SelectedItem, Ownership)
            If selected IsNot Nothing Then _ownerships.Remove(selected)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            ' Commits the cell or row still being edited; without this its value would not reach
            ' _ownerships before the dialog closes.
            OwnerGrid.CommitEdit(DataGridEditingUnit.Row, True)
            DialogResult = True
        End Sub
    End Class
End Namespace
