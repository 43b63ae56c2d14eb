Imports FuseChartsEngine.Models.UserConfig

Namespace Services.Config

Public Interface IUserConfigService

    Sub Initialise()

    Function GetConfig() As UserConfigModel

    ''' <summary>
    ''' Accepts the same UserConfigModel type that GetConfig returns, so a fetched model can be
    ''' changed and passed back whole.
    ''' </summary>
    Sub SaveConfig(config As UserConfigModel)

End Interface

End Namespace
