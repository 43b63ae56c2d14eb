Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation

Namespace Services.Visualisation

Public Interface IChartService

    Function CreateNewChart(pack As FuseChartsPack) As Chart
    ''' <summary>
    ''' Works on the whole pack, whereas BuildChart takes a single Chart.
    ''' </summary>
    Sub ForceChartRefresh(pack As FuseChartsPack)
    Sub BuildChart(chart As Chart)
    ''' <summary>
    ''' Get and Set take a ChartStateProperty, so each Boolean flag from ShowDetails to
    ''' IsCreatedTextEnabled is addressed by enum value rather than by its own property.
    ''' </summary>
    Function GetChartState(chart As Chart, prop As ChartStateProperty) As Boolean
    Sub SetChartState(chart As Chart, prop As ChartStateProperty, value As Boolean)

    ''' <summary>
    ''' NodeChanged reports single ChartNode changes, while ChartUpdated covers the whole chart;
    ''' NodeChangeType has no relationship value, unlike IEntityService.ChangeType.
    ''' </summary>
    Event NodeChanged(node As ChartNode, changeType As NodeChangeType)
    Event ChartUpdated(chart As Chart)

    Enum NodeChangeType
        Add
        Delete
        Update
    End Enum

End Interface

End Namespace
