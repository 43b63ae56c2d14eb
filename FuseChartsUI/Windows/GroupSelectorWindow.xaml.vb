' Shows the given groups in a list and returns the one selected on OK, or Nothing if the window is
' closed any other way.
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    Public Class GroupSelectorWindow
        Implements IGroupSelectorWindow

        Public Overloads Function ShowDialog(groups As IList(Of Group)) As Group Implements IGroupSelectorWindow.ShowDialog
            GroupList.ItemsSource = groups
            Return If(MyBase.ShowDialog() = True, DirectCast(GroupList.SelectedItem, Group), Nothing)
        End Function

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            ' OK does nothing until a group is selected, so a True result always carries a
            ' selection.
            If GroupList.SelectedItem IsNot Nothing Then DialogResult = True
        End Sub
    End Class
End Namespace
