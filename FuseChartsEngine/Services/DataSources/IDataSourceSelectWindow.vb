Imports FuseChartsEngine.Models.DataSource

Namespace Services.DataSources

Public Interface IDataSourceSelectWindow

    ''' <summary>
    ''' Takes no arguments and returns the chosen DataSourceConfig, so the options shown come from
    ''' the implementation.
    ''' </summary>
    Function ShowDialog() As DataSourceConfig

End Interface

End Namespace
