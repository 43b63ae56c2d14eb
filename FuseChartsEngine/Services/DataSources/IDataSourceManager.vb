Imports FuseChartsEngine.Models

Namespace Services.DataSources

Public Interface IDataSourceManager

    ''' <summary>
    ''' Returns only a Boolean, so any entities obtained are not handed back directly and can only
    ''' reach the caller through the pack argument.
    ''' </summary>
    Function GetEntities(pack As FuseChartsPack) As Boolean

End Interface

End Namespace
