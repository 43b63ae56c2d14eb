Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.UserConfig
Imports FuseChartsEngine.Services.Config

Namespace Services.Resources
''' <summary>
''' Retrieves the list of ResourcePacks from user's config store.
''' </summary>
''' <remarks>
''' ResourcePacks are stored in the user config as name-filepath tuples. Will
''' be null if no ResourcePacks are saved.
''' </remarks>
''' <seealso cref="FuseChartsEngine.Services.Resources.IResourcePackListService" />
Public Class ResourcePackListService
    Implements IResourcePackListService

    Private ReadOnly _userConfigService As IUserConfigService

    Public Sub New(userConfigService As IUserConfigService)
        _userConfigService = userConfigService
    End Sub

    Public Function GetResourcesPackList() As ResourcesPackList Implements IResourcePackListService.GetResourcesPackList
        Dim userConfig As UserConfigModel = _userConfigService.GetConfig()

        Return userConfig?.ResourcesPackList
    End Function

    Public Sub SaveResourcesPackList(list As ResourcesPackList) Implements IResourcePackListService.SaveResourcesPackList
        Dim userConfig As UserConfigModel = _userConfigService.GetConfig()

        userConfig.ResourcesPackList = list

        _userConfigService.SaveConfig(userConfig)
    End Sub
End Class
End Namespace
