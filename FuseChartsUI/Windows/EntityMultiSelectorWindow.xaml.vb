Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities

Namespace Windows
    ''' <summary>
    ''' Lists the entities read from a data source, each ticked at first; OK returns a new list of
    ''' the ticked ones in their original order.
    ''' </summary>
    Public Class EntityMultiSelectorWindow
        Implements IEntityMultiSelectorWindow

        Public Overloads Function ShowDialog(entities As EntityList, entityService As IEntityService, pack As FuseChartsPack) As EntityList Implements IEntityMultiSelectorWindow.ShowDialog
            EntityList.ItemsSource = entities
            EntityList.SelectAll()
            If MyBase.ShowDialog() <> True Then Return Nothing

            Dim ticked = entityService.CreateNewEntityList(pack)
            For Each entity In entities.Where(Function(e) EntityList.SelectedItems.Contains(e)).ToList()
                ticked.Add(entity)
            Next
            Return ticked
        End Function

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class
End Namespace
