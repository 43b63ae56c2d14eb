' Checks that closing the resource pack list window redraws the chart once. The test builds real
' filesystem and user config services in a fresh config folder, initialising each before it is
' handed on, then builds a controller whose chart editor and resource pack list window are one and
' the same EditorsDouble. ManageResourcePacks opens the list through the window factory, and
' EditList returns at once, so the count of UpdateChart calls is the only effect left to observe.
Imports FuseChartsEngine.Controllers
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Visualisation
Imports Xunit

Public Class ChartTests
    ''' <summary>
    ''' Stands in for the WPF chart editor and resource pack list window, counting the chart's
    ''' refreshes.
    ''' </summary>
    Private Class EditorsDouble
        Implements IChartEditor, IResourcePackListEditor
        ''' <summary>
        ''' Counts every UpdateChart call, whatever its zoom argument; the test expects exactly one.
        ''' </summary>
        Public Property Refreshes As Integer

        ''' <summary>
        ''' The three events are declared only to meet IChartEditor; nothing in this double raises
        ''' them.
        ''' </summary>
        Public Event EntityToBeEdited(chart As Chart, entityId As String) Implements IChartEditor.EntityToBeEdited
        Public Event AnnotationToBeEdited(chart As Chart, annotationId As String) Implements IChartEditor.AnnotationToBeEdited
        Public Event RelationshipToBeEdited(chart As Chart, startID As String, endID As String) Implements IChartEditor.RelationshipToBeEdited

        Public Sub UpdateChart(Optional zoom As Boolean = True) Implements IChartEditor.UpdateChart
            Refreshes += 1
        End Sub
        Public Sub Edit(chart As Chart) Implements IChartEditor.Edit
        End Sub
        Public Sub ExportToImage() Implements IChartEditor.ExportToImage
        End Sub
        Public Function ExportToPdf() As Boolean Implements IChartEditor.ExportToPdf
            Return False
        End Function
        Public Sub SetChartState(chart As Chart, prop As ChartStateProperty, value As Boolean) Implements IChartEditor.SetChartState
        End Sub
        Public Sub ExportToClipboard() Implements IChartEditor.ExportToClipboard
        End Sub
        Public Sub ResetZoom() Implements IChartEditor.ResetZoom
        End Sub
        Public Sub ZoomOut() Implements IChartEditor.ZoomOut
        End Sub
        Public Sub ZoomIn() Implements IChartEditor.ZoomIn
        End Sub
        Public Sub RequestDeleteSelectedNodes() Implements IChartEditor.RequestDeleteSelectedNodes
        End Sub
        ''' <summary>
        ''' Returns at once, as if the user closed the list without making any change.
        ''' </summary>
        Public Sub EditList(list As ResourcesPackList) Implements IResourcePackListEditor.EditList
        End Sub
    End Class

    <Fact>
    Public Sub ClosingTheResourcePackListRedrawsTheChart()
        ' A fresh folder is set before any service is built, so each run starts from empty config.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", TestFolder.Create())
        Dim filesystemService As New FilesystemService(New ProductInfoProvider)
        filesystemService.Initialise()
        Dim configService As New UserConfigService(filesystemService)
        configService.Initialise()
        Dim editors As New EditorsDouble
        ' The same double goes in as the chart editor and is also returned by the list window
        ' factory, so its counter sees the refresh whichever role triggers it.
        Dim controller As New FuseChartsController(configService, New ProductInfoProvider, Nothing, filesystemService, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, editors, Nothing, Nothing, New ResourcePackListService(configService), Function() editors, Nothing, Nothing, Nothing, Nothing, Nothing)

        controller.ManageResourcePacks()

        Assert.Equal(1, editors.Refreshes)
    End Sub
End Class
