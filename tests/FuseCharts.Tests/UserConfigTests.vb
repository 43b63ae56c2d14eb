' Checks that user settings written by UserConfigService survive a round trip through storage.
' Each test first points XDG_CONFIG_HOME at a fresh temporary folder, then builds and initialises
' a FilesystemService, so every test has its own settings file. Reads always go through a new
' UserConfigService, so the assertions see what was stored rather than the object still held in
' memory.
Imports System.IO
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Runtime
Imports Xunit

Public Class UserConfigTests
    Private ReadOnly _filesystemService As FilesystemService

    Public Sub New()
        ' The user's application data folder is moved into this test's own folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", TestFolder.Create())
        _filesystemService = New FilesystemService(New ProductInfoProvider)
        _filesystemService.Initialise()
    End Sub

    Private ReadOnly Property ConfigPath As String
        Get
            Return $"{_filesystemService.AppDataPath}\userconfig.xml"
        End Get
    End Property

    <Fact>
    Public Sub InitialiseWritesTheDefaults()
        ' Defaults come from one instance and are read by another, so they must have been written
        ' out, not just kept in memory.
        Call New UserConfigService(_filesystemService).Initialise()

        Dim config = New UserConfigService(_filesystemService).GetConfig()
        Assert.Empty(config.ResourcesPackList.PackRefs)
        ' With no data sources configured by default, the list reads back as Nothing rather than
        ' as an empty list.
        Assert.Null(config.DataSourcesConfigList)
    End Sub

    <Fact>
    Public Sub SavedCsvConfigComesBack()
        Dim service As New UserConfigService(_filesystemService)
        service.Initialise()
        Dim config = service.GetConfig()
        config.DataSourcesConfigList = New DataSourceConfigList
        config.DataSourcesConfigList.Configs.Add(New CSVConfig("Clients", "clients.csv") With {.NameHeading = "Client"})
        service.SaveConfig(config)

        ' Single also checks that exactly one config came back. DirectCast throws if that config
        ' is not a CSVConfig.
        Dim read = DirectCast(New UserConfigService(_filesystemService).GetConfig().DataSourcesConfigList.Configs.Single(), CSVConfig)
        Assert.Equal("Clients", read.Name)
        Assert.Equal("clients.csv", read.Pathname)
        Assert.Equal("Client", read.NameHeading)
    End Sub

    <Fact>
    Public Sub ConfigsWithoutIdOrNameAreDropped()
        Dim service As New UserConfigService(_filesystemService)
        service.Initialise()
        Dim config = service.GetConfig()
        config.DataSourcesConfigList = New DataSourceConfigList
        config.DataSourcesConfigList.Configs.Add(New CSVConfig("Kept", "a.csv"))
        ' An empty name, and a missing Id on the next line, each make a config that should not be
        ' kept.
        config.DataSourcesConfigList.Configs.Add(New CSVConfig("", "b.csv"))
        config.DataSourcesConfigList.Configs.Add(New CSVConfig("No Id", "c.csv") With {.Id = Nothing})
        service.SaveConfig(config)

        Dim read = New UserConfigService(_filesystemService).GetConfig()
        ' Of the three configs added, only "Kept" comes back.
        Assert.Equal({"Kept"}, read.DataSourcesConfigList.Configs.Select(Function(c) c.Name))
    End Sub
End Class
