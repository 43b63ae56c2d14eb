' Runs DataSourceManager end to end, with window doubles in place of the dialogs. The manager asks
' the source window for a config and builds the source with the factory. It passes the group's
' entities to the entity window and puts the ticked list into the pack; with a single group, the
' group window is not shown. The doubles are fields, so the factories in Manager return instances
' the tests can inspect afterwards.
Imports System.IO
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports Xunit

Public Class ImportTests
    Private ReadOnly _entityService As New EntityService(New PropertyService)
    ''' <summary>
    ''' Field initialisers run in declaration order, so _entityService must be declared above this
    ''' line.
    ''' </summary>
    Private ReadOnly _factory As New DataSourceFactory(New OdbcConnectionProvider, _entityService)

    Private Class SourceWindowDouble
        Implements IDataSourceSelectWindow
        ''' <summary>
        ''' Left as Nothing, it acts as a cancelled dialog.
        ''' </summary>
        Public Property Choice As DataSourceConfig
        Public Function ShowDialog() As DataSourceConfig Implements IDataSourceSelectWindow.ShowDialog
            Return Choice
        End Function
    End Class

    Private Class GroupWindowDouble
        Implements IGroupSelectorWindow
        Public Property Shown As Boolean
        Public Function ShowDialog(groups As IList(Of Group)) As Group Implements IGroupSelectorWindow.ShowDialog
            Shown = True
            ' Records that it was asked and chooses no group.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Ticks every entity but the first, as the window would return them.
    ''' </summary>
    Private Class EntityWindowDouble
        Implements IEntityMultiSelectorWindow
        Public Function ShowDialog(entities As EntityList, entityService As IEntityService, pack As FuseChartsPack) As EntityList Implements IEntityMultiSelectorWindow.ShowDialog
            ' The ticked list is built by the service for the given pack, which the last assertion
            ' of the first test relies on.
            Dim ticked = entityService.CreateNewEntityList(pack)
            For Each entity In entities.Skip(1)
                ticked.Add(entity)
            Next
            Return ticked
        End Function
    End Class

    Private ReadOnly _sourceWindow As New SourceWindowDouble
    Private ReadOnly _groupWindow As New GroupWindowDouble

    Private Function Manager() As DataSourceManager
        Return New DataSourceManager(Function() _sourceWindow, AddressOf _factory.GetDataSource, Function() _groupWindow, Function() New EntityWindowDouble, _entityService)
    End Function

    <Fact>
    Public Sub SingleGroupIsTakenAndTickedEntitiesLandInThePack()
        Dim path = IO.Path.Combine(TestFolder.Create(), "clients.csv")
        File.WriteAllLines(path, {"Name,Type", "Ann,Individual", "Bob,Individual", "Cal Pty Ltd,Company"})
        _sourceWindow.Choice = New CSVConfig("Clients", path) With {.NameHeading = "Name", .EntityTypeHeading = "Type"}
        Dim pack As New FuseChartsPack

        Assert.True(Manager().GetEntities(pack))

        Assert.False(_groupWindow.Shown)
        ' A CSV source names its one group "CSV GROUP".
        Assert.Equal("CSV GROUP", pack.GroupName)
        Assert.Equal({"Bob", "Cal Pty Ltd"}, pack.EntityList.Select(Function(e) e.Name))
        ' Every imported entity points back to the pack's own list.
        Assert.All(pack.EntityList, Sub(e) Assert.Same(pack.EntityList, e.EntityList))
    End Sub

    <Fact>
    Public Sub CancelledSourceDialogLeavesThePackWithoutEntities()
        Dim pack As New FuseChartsPack

        ' Cancelling returns False and leaves the pack with no list at all, not an empty one.
        Assert.False(Manager().GetEntities(pack))

        Assert.Null(pack.EntityList)
        Assert.False(_groupWindow.Shown)
    End Sub
End Class
