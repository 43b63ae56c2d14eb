' Renders a WPF visual to a PNG, a PDF or the clipboard, embedding the chart's pack under the key
' FuseChartsXml after the serialiser writes it and the zipper compresses it. ExportToPng does all
' the rendering and writes a PNG that carries this payload in an iTXt chunk. ExportToPdf and
' ExportToClipboard call it with a temporary path and launch off, then read that file back. The
' PDF route puts the image on one page and stores the same payload as custom document metadata.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.IO
Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Graphics

Namespace Services.IO
''' <summary>
''' Prints a WPF control to a PDF
''' </summary>
''' <seealso cref="FuseChartsEngine.Services.IO.IWpfPrinter" />
Public Class WpfPrinter
    Implements IWpfPrinter

    ''' <summary>
    ''' The pack serialiser
    ''' </summary>
    Private ReadOnly _serialiser As ISaveFuseChartsPacks

    Private ReadOnly _saveDialog As ISaveDialog

    Private ReadOnly _zipper As IZipper

    Public Sub New(serialiser As ISaveFuseChartsPacks, saveDialog As ISaveDialog, zipper As IZipper)
        _serialiser = serialiser
        _saveDialog = saveDialog
        _zipper = zipper
    End Sub

    ''' <summary>
    ''' Border in PDF points left around the chart image on every edge of the page.
    ''' </summary>
    Public Const MARGIN As Integer = 25

    ''' <summary>
    ''' Export the WPF control to PDF
    ''' </summary>
    ''' <param name="wpfControl">The WPF control.</param>
    ''' <param name="chart">The chart.</param>
    Public Function ExportToPdf(wpfControl As Visual, chart As Models.Visualisation.Chart) As Boolean Implements IWpfPrinter.ExportToPdf

        Dim element = DirectCast(wpfControl, FrameworkElement)

        ' A null or blank path from the dialog skips the whole export block.
        Dim filepath = _saveDialog.GetSavePath(chart.Pack, FileTypes.Pdf)

        If Not String.IsNullOrWhiteSpace(filepath) Then

            ' The intermediate PNG gets a random temp name and is deleted only after a successful
            ' save.
            Dim pngpath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".png")

            ExportToPng(wpfControl, chart, pngpath, False)

            Dim chartXml As String = Nothing

            Using stream = New MemoryStream()
                _serialiser.Save(chart.Pack, stream, False)
                ' Rewinds the stream the serialiser just wrote; without this the reader would
                ' start at the end and read nothing.
                stream.Seek(0, SeekOrigin.Begin)
                Using reader = New StreamReader(stream)
                    chartXml = reader.ReadToEnd()
                End Using
            End Using

            chartXml = _zipper.Compress(chartXml)

            Using document = New PdfDocument()

                Dim section As PdfSection = document.Sections.Add()
                ' Portrait and landscape use the same two dimensions, swapped between height and
                ' width.
                If chart.IsPortrait Then
                    section.PageSettings.Height = 842
                    section.PageSettings.Width = 595
                Else
                    section.PageSettings.Height = 595
                    section.PageSettings.Width = 842
                End If

                Dim page As PdfPage = section.Pages.Add()

                section.PageSettings.Margins.All = 0

                Using image As New PdfBitmap(pngpath)
                    ' The image is drawn at MARGIN from the top-left and sized to the client area
                    ' less MARGIN on each edge, so a client width of 842 gives 842 - 50 = 792. The
                    ' chart is stretched to fit whatever its own aspect ratio.
                    page.Graphics.DrawImage(image, MARGIN, MARGIN, (page.GetClientSize().Width - (2 * MARGIN)), (page.GetClientSize().Height - (2 * MARGIN)))

                    document.DocumentInformation.CustomMetadata("FuseChartsXml") = chartXml

                    Try
                        document.Save(filepath)
                    Catch ex As IOException
                        ' Any IOException is reported as the file being open elsewhere, and the
                        ' method returns False.
                        MessageBox.Show($"Failed to save chart.{vbCrLf}{vbCrLf}The following file is open in another application:{vbCrLf}{filepath}{vbCrLf}{vbCrLf}Please close it and try again.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try

                End Using
            End Using
            File.Delete(pngpath)

        End If

        ' open the document
        Try
            ' Opens the PDF in the system's associated application; a launch failure yields False.
            Process.Start(filepath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Export the WPF control to Png
    ''' </summary>
    ''' <param name="wpfControl">The WPF control.</param>
    ''' <param name="chart">The chart.</param>
    Public Sub ExportToPng(wpfControl As Visual, chart As Models.Visualisation.Chart, Optional filepath As String = Nothing, Optional launch As Boolean = True) Implements IWpfPrinter.ExportToPng

        Dim dpi As Integer = 96

        Dim scale As Integer = 3

        If wpfControl Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(filepath) Then
            filepath = _saveDialog.GetSavePath(chart.Pack, FileTypes.Png)
        End If

        If String.IsNullOrWhiteSpace(filepath) Then
            Return
        End If
        Dim element = DirectCast(wpfControl, FrameworkElement)
        Dim bounds As Rect = New Rect(element.RenderSize)
        Dim left As Double = bounds.Left

        ' A Rect built from a size sits at the origin, so left is 0. A 400 by 300 control
        ' therefore gives a 1200 by 900 bitmap at 288 dpi, the same layout at triple resolution.
        Dim rtb As New RenderTargetBitmap(CInt(bounds.Width + (left * 2)) * scale, CInt(bounds.Height + (left * 2)) * scale, dpi * scale, dpi * scale, PixelFormats.Pbgra32)
        rtb.Render(wpfControl)

        Dim rect As Rect = New Rect(0, 0, rtb.PixelWidth, rtb.PixelHeight)

        ' render white background
        Dim visual = New DrawingVisual()
        Dim dc = visual.RenderOpen()
        ' White is painted under the captured image so transparent areas come out white.
        dc.DrawRectangle(New SolidColorBrush(Colors.White), Nothing, rect)
        dc.DrawImage(rtb, rect)
        dc.Close()

        'this is required to redraw after overlay of white background did not work
        Dim rtb2 = New RenderTargetBitmap(rtb.PixelWidth, rtb.PixelHeight, dpi, dpi, rtb.Format)
        ' At 96 dpi one device-independent unit is one pixel, so the pixel-sized rect fills this
        ' same-sized bitmap exactly.
        rtb2.Render(visual)
        rtb = rtb2

        Dim pngenc As New PngBitmapEncoder()

        Dim metadata As New BitmapMetadata("png")

        Dim chartXml As String = Nothing

        Using stream = New MemoryStream()
            _serialiser.Save(chart.Pack, stream, False)
            stream.Seek(0, SeekOrigin.Begin)
            Using reader = New StreamReader(stream)
                chartXml = reader.ReadToEnd()
            End Using
        End Using

        chartXml = _zipper.Compress(chartXml)

        ' The keyword goes in as a character array and the compressed pack as the iTXt text entry.
        metadata.SetQuery("/iTXt/Keyword", "FuseChartsXml".ToCharArray())
        metadata.SetQuery("/iTXt/TextEntry", chartXml)

        Dim bitmapFrame = System.Windows.Media.Imaging.BitmapFrame.Create(rtb, Nothing, metadata, Nothing)
        pngenc.Frames.Add(bitmapFrame)

        Using ms As Stream = File.Create(filepath)
            pngenc.Save(ms)
        End Using

        If Not launch Then
            Return
        End If

        Try
            Process.Start(filepath)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Export the WPF control to the clipboard
    ''' </summary>
    ''' <param name="wpfControl">The WPF control.</param>
    ''' <param name="chart">The chart.</param>
    Public Sub ExportToClipboard(wpfControl As Visual, chart As Models.Visualisation.Chart) Implements IWpfPrinter.ExportToClipboard
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".png")

        Me.ExportToPng(wpfControl, chart, filepath:=tempPath, launch:=False)

        Dim image As BitmapSource
        Using stream = File.OpenRead(tempPath)
            ' OnLoad decodes the image before the stream closes, which lets the temp file be
            ' deleted before the clipboard call.
            image = BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        End Using
        File.Delete(tempPath)

        Clipboard.SetImage(image)
    End Sub
End Class
End Namespace
