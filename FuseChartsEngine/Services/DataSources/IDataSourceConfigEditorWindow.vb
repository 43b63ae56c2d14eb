Imports FuseChartsEngine.Models.DataSource

Namespace Services.DataSources

''' <summary>
''' Both dialogs return a DataSourceConfig; NewConfigDialog starts from no input, while
''' EditConfigDialog receives an existing config to change.
''' </summary>
Public Interface IDataSourceConfigEditorWindow

    Function NewConfigDialog() As DataSourceConfig

    Function EditConfigDialog(config As DataSourceConfig) As DataSourceConfig

End Interface

End Namespace
