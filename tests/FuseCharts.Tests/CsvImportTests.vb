' Imports clients from a CSV file through the data source factory and checks how rows become
' entities. Import writes the given lines, header first, to a fresh file, maps the headings by
' name, and reads the entities of the first group. Because the mapping is by name, the column
' order in the file need not match the config.
Imports System.IO
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports Xunit

Public Class CsvImportTests
    Private ReadOnly _entityService As New EntityService(New PropertyService)

    Private Function Import(ParamArray lines As String()) As EntityList
        Dim path = IO.Path.Combine(TestFolder.Create(), "clients.csv")
        File.WriteAllLines(path, lines)
        Dim config As New CSVConfig("Clients", path) With {
            .NameHeading = "Client", .EntityTypeHeading = "Kind", .ABNHeading = "ABN", .ACNHeading = "ACN", .DOBHeading = "Born"}
        Dim factory As New DataSourceFactory(New OdbcConnectionProvider, _entityService)
        Dim source = factory.GetDataSource(config)
        Return source.GetEntities(source.GetGroups()(0), New FuseChartsPack)
    End Function

    <Fact>
    Public Sub HeadingsMapNameTypeAbnAndDayFirstBirthday()
        ' ACN is configured but absent from the header, and the import still succeeds.
        Dim entities = Import("Kind,Client,ABN,Born",
                              "Individual,Jane Citizen,,03/04/1980",
                              "Unit Trust,Citizen Family Trust,51 824 753 556,",
                              "Trustee-Company,Citizen Pty Ltd,12 345 678 901,")

        Assert.Equal({"Jane Citizen", "Citizen Family Trust", "Citizen Pty Ltd"}, entities.Select(Function(e) e.Name))
        ' Type text is mapped, not parsed: "Unit Trust" gives Trust and "Trustee-Company" gives
        ' TrusteeCompany.
        Assert.Equal({"Individual", "Trust", "TrusteeCompany"}, entities.Select(Function(e) e.EntityType.ToString()))
        ' The date is read day first: 03/04/1980 is 3 April 1980, not 4 March.
        Assert.Equal(New Date?(New Date(1980, 4, 3)), entities(0).GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime)
        ' The ABN is kept as text, spaces included.
        Assert.Equal("12 345 678 901", entities(2).GetProperty(Of TextProperty)(ExtraProperty.PropertyType.Abn).Text)
    End Sub

    <Fact>
    Public Sub RowsWithBlankNameOrUnknownTypeAreSkipped()
        ' One row lacks a name and one has a type with no mapping; both rows are dropped rather
        ' than imported half-filled.
        Dim entities = Import("Client,Kind",
                              ",Company",
                              "Mystery Holdings,Spaceship",
                              "Real Holdings,Company")

        Assert.Equal({"Real Holdings"}, entities.Select(Function(e) e.Name))
    End Sub
End Class
