Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Caching
Imports System.Runtime.Serialization
Imports System.Xml
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.UserConfig
Imports FuseChartsEngine.Services.IO

Namespace Services.Config
    Public Class UserConfigService
        Implements IUserConfigService

        Private ReadOnly _filesystemService As IFilesystemService
        ''' <summary>
        ''' Holds at most one entry, the last saved config, under ConfigCacheKey; once it expires,
        ''' GetConfig reads the file again.
        ''' </summary>
        Private ReadOnly _configCache As New MemoryCache("ConfigCache")
        Private Const ConfigCacheKey As String = "CONFIGCACHE"
        Private ReadOnly _cacheTimeout As TimeSpan = TimeSpan.FromMinutes(1)

        Public Sub New(filesystemService As IFilesystemService)
            _filesystemService = filesystemService
        End Sub

        Private ReadOnly Property UserConfigFilename As String = "userconfig.xml"

        Private ReadOnly Property UserConfigPath As String
            Get
                Return $"{_filesystemService.AppDataPath}\{UserConfigFilename}"
            End Get
        End Property

        ''' <summary>
        ''' Writes a default config only when no file exists, so GetConfig can open the path
        ''' afterwards; an existing file is left untouched, and the save also fills the cache.
        ''' </summary>
        Public Sub Initialise() Implements IUserConfigService.Initialise
            If Not File.Exists(UserConfigPath) Then
                Dim config = New UserConfigModel() With {
                    .ResourcesPackList = New ResourcesPackList() With {
                        .PackRefs = New ObservableCollection(Of Tuple(Of String, String))()
                    }
                }

                SaveConfig(config)
            End If
        End Sub

        Public Function GetConfig() As UserConfigModel Implements IUserConfigService.GetConfig
            ' A cache hit returns the same object that SaveConfig stored, without reading the
            ' file.
            If _configCache.Contains(ConfigCacheKey) Then
                Return DirectCast(_configCache.Item(ConfigCacheKey), UserConfigModel)
            End If
            Dim serializer = New DataContractSerializer(GetType(UserConfigModel))
            Using reader As StreamReader = New StreamReader(UserConfigPath)
                Using xmlIn As XmlReader = XmlReader.Create(reader)
                    Dim config As UserConfigModel = DirectCast(serializer.ReadObject(xmlIn), UserConfigModel)

                    ' The null-conditional chain gives Nothing when any part is missing, and If
                    ' treats that as False, so files without data source configs skip the cleanup.
                    If config?.DataSourcesConfigList?.Configs?.Any() Then
                        ' Entries that are Nothing or lack an Id or Name are collected first and
                        ' removed in a second loop, because a collection cannot be changed while
                        ' For Each walks it; the removal is not written back to the file.
                        Dim removableConfigs = New List(Of DataSourceConfig)

                        For Each dataSourceConfig In config.DataSourcesConfigList.Configs
                            If dataSourceConfig Is Nothing OrElse String.IsNullOrWhiteSpace(dataSourceConfig.Id) OrElse String.IsNullOrWhiteSpace(dataSourceConfig.Name) Then
                                removableConfigs.Add(dataSourceConfig)
                            End If
                        Next

                        For Each dataSourceConfig In removableConfigs
                            config.DataSourcesConfigList.Configs.Remove(dataSourceConfig)
                        Next
                    End If

                    ' A config read from disk is not put into the cache; only SaveConfig fills it.
                    Return config
                End Using
            End Using
        End Function

        Public Sub SaveConfig(config As UserConfigModel) Implements IUserConfigService.SaveConfig
            Dim serializer = New DataContractSerializer(GetType(UserConfigModel))

            ' StreamWriter without the append flag truncates the file, so each save replaces the
            ' whole XML document.
            Using writer As StreamWriter = New StreamWriter(UserConfigPath)
                Using xmlOut As XmlWriter = XmlWriter.Create(writer, New XmlWriterSettings() With {.Indent = True})
                    serializer.WriteObject(xmlOut, config)
                End Using
            End Using

            Cache(config)
        End Sub

        Private Sub Cache(configModel As UserConfigModel)
            If (_configCache.Contains(ConfigCacheKey)) Then

                _configCache.Remove(ConfigCacheKey)
            End If

            ' Expiry is absolute from the save: a save at 10:00:00 is served from the cache until
            ' 10:01:00, however often it is read.
            _configCache.Add(ConfigCacheKey, configModel, Now + _cacheTimeout)
        End Sub
    End Class
End Namespace
