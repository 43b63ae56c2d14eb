Imports System.Windows.Media
Imports FuseChartsEngine.Models.Visualisation

Namespace Services.IO

Public Interface IWpfPrinter

    ''' <summary>
    ''' Only the PDF export reports success as a Boolean; the PNG and clipboard exports return
    ''' nothing.
    ''' </summary>
    Function ExportToPdf(wpfControl As Visual, chart As Chart) As Boolean

    ''' <summary>
    ''' filepath defaults to Nothing and launch to True, so a call with neither argument passes no
    ''' path and requests launch.
    ''' </summary>
    Sub ExportToPng(wpfControl As Visual, chart As Chart, Optional filepath As String = Nothing, Optional launch As Boolean = True)

    Sub ExportToClipboard(wpfControl As Visual, chart As Chart)

End Interface

End Namespace
