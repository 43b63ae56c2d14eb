Imports FuseChartsEngine.Models.Visualisation

Namespace Services.Visualisation

Public Interface IChartEditor

    ''' <summary>
    ''' None of the export or zoom members take a chart, so they act on the chart the implementation
    ''' holds, such as the one given to Edit.
    ''' </summary>
    Sub Edit(chart As Chart)

    Function ExportToPdf() As Boolean

    Sub ExportToImage()

    ''' <summary>
    ''' Same signature as IChartService.SetChartState; it is the only member here apart from Edit
    ''' that takes the chart explicitly.
    ''' </summary>
    Sub SetChartState(chart As Chart, prop As ChartStateProperty, value As Boolean)

    Sub ExportToClipboard()

    Sub ResetZoom()

    Sub ZoomOut()

    Sub ZoomIn()

    ''' <summary>
    ''' Forces a refresh of the editor's views.
    ''' </summary>
    Sub UpdateChart(Optional zoom As Boolean = True)

    Sub RequestDeleteSelectedNodes()

    ''' <summary>
    ''' These events carry string IDs matching IEntityEditor's EditEntity, EditAnnotation and
    ''' EditRelationship, with startID and endID in the parentID and childID positions.
    ''' </summary>
    Event EntityToBeEdited(chart As Chart, entityId As String)
    Event AnnotationToBeEdited(chart As Chart, annotationId As String)
    Event RelationshipToBeEdited(chart As Chart, startID As String, endID As String)

End Interface

End Namespace
