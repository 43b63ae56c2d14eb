Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.Visualisation

Namespace Services.UI

Public Interface IDisplayEditors

    Sub ShowDialog()
    ''' <summary>
    ''' The three Display overloads accept an entity editor, a chart editor, or both; ShowDialog is
    ''' a separate call with no arguments.
    ''' </summary>
    Sub Display(entityEditor As IEntityEditor)
    Sub Display(chartEditor As IChartEditor)
    Sub Display(entityEditor As IEntityEditor, chartEditor As IChartEditor)

End Interface

End Namespace
