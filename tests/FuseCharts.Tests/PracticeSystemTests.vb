Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports Xunit

Public Class PracticeSystemTests
    Private ReadOnly _entityService As New EntityService(New PropertyService)
    Private ReadOnly _factory As New DataSourceFactory(New OdbcConnectionProvider, _entityService)

    Private Shared Function Describe(entities As EntityList) As String()
        Return entities.Select(Function(e) $"{e.Name}:{e.EntityType}").ToArray()
    End Function

    <Fact>
    Public Sub ApsByDebtorReadsGroupsAndMapsClientTypes()
        Dim source = _factory.GetDataSource(New ApsConfig("APS", ApsQueryType.Debtor, ApsConnectionString))

        Dim groups = source.GetGroups()
        Assert.Equal({"100:Brown, Peter", "200:Green Holdings Pty Ltd"}, groups.Select(Function(g) $"{g.Id}:{g.Name}"))

        Dim entities = source.GetEntities(groups(0), New FuseChartsPack)
        ' Group 100's clients come back in this order; the super fund is typed Company and the
        ' nominee company TrusteeCompany.
        Assert.Equal({"Brown Family Trust:Trust", "Brown Nominees Pty Ltd:TrusteeCompany", "Brown Super Fund:Company",
                      "Brown, Mary:Individual", "Brown, Peter:Individual"}, Describe(entities))
    End Sub

    <Fact>
    Public Sub ApsByFamilyGroupUsesTheFamilyGroupQueries()
        Dim source = _factory.GetDataSource(New ApsConfig("APS", ApsQueryType.FamilyGroup, ApsConnectionString))

        Dim groups = source.GetGroups()
        ' The family group query gives different group ids, and group 101 reaches Green Unit Trust
        ' as well as the Brown family.
        Assert.Equal({"101", "200"}, groups.Select(Function(g) g.Id))

        Dim entities = source.GetEntities(groups(0), New FuseChartsPack)
        Assert.Equal({"Brown Family Trust:Trust", "Brown, Mary:Individual", "Brown, Peter:Individual", "Green Unit Trust:Trust"}, Describe(entities))
    End Sub

    Private Function GreatSoft(Optional secret As String = "greatsoft-secret") As IDataSource
        Return _factory.GetDataSource(New GreatSoftConfig("GreatSoft", ServerUrl, Nothing) With {.ClientId = "fusecharts", .ClientSecret = secret})
    End Function

    <Fact>
    Public Sub GreatSoftReadsGroupsAndClientsAcrossPages()
        Dim source = GreatSoft()

        Dim groups = source.GetGroups()
        Assert.Equal({"SMITH:Smith Family Group", "JONES:Jones Group"}, groups.Select(Function(g) $"{g.Id}:{g.Name}"))

        Dim entities = source.GetEntities(groups(0), New FuseChartsPack)
        Assert.Equal({"Jane Smith:Individual", "John Smith:Individual", "Smith Family Trust:Trust", "Smith Pty Ltd:Company", "Smith & O'Brien:Partnership"}, Describe(entities))
        ' Jane Smith's birthday is read as 6 May 1970, while John Smith has the property with no
        ' date.
        Assert.Equal(New Date?(New Date(1970, 5, 6)), entities(0).GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime)
        Assert.Null(entities(1).GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime)
        ' A trust's start date lands in TrustStart, not in Birthday.
        Assert.Equal(New Date?(New Date(2001, 7, 1)), entities(2).GetProperty(Of DateProperty)(ExtraProperty.PropertyType.TrustStart).DateTime)

        Dim connector As New WelsaNor.WelsaNor(New WelsaNor.RestClientFactory, New WelsaNor.GreatsoftConfig With {.BaseUri = ServerUrl, .ClientId = "fusecharts", .ClientSecret = "greatsoft-secret"})
        ' Called directly, the connector renames columns by the map, so each row's GroupCode entry
        ' holds the group description.
        Dim renamed = connector.LookupGroups(Nothing, New Dictionary(Of String, String) From {{"GroupCode", "GroupDescription"}})
        Assert.Equal({"Smith Family Group", "Jones Group"}, renamed.Select(Function(row) row("GroupCode")))
    End Sub

    <Fact>
    Public Sub GreatSoftWithWrongCredentialsThrows()
        ' ThrowsAny accepts any exception type; only the start of the message is fixed.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() GreatSoft("wrong").GetGroups())
        Assert.StartsWith("Could not successfully authenticate", ex.Message)
    End Sub
End Class
