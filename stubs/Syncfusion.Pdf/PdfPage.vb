' Stand-in for Syncfusion's PdfPage: its client area is the section's page less its margins.
Imports System.Drawing
Imports Syncfusion.Pdf.Graphics

Public Class PdfPage
    Private ReadOnly _section As PdfSection

    Public ReadOnly Property Graphics As New PdfGraphics

    Public Sub New(section As PdfSection)
        _section = section
    End Sub

    Public Function GetClientSize() As SizeF
        Dim settings = _section.PageSettings
        Return New SizeF(settings.Width - 2 * settings.Margins.All, settings.Height - 2 * settings.Margins.All)
    End Function
End Class
