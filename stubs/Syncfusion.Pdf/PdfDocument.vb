' Stand-in for Syncfusion's PdfDocument (Syncfusion is not served here): only the members that
' WpfPrinter calls. Save hands the pages, images and document information to PDFsharp.
Imports PdfSharp.Drawing

Public Class PdfDocument
    Implements IDisposable

    Public ReadOnly Property Sections As New PdfSectionCollection
    Public ReadOnly Property DocumentInformation As New PdfDocumentInformation

    Public Sub Save(filename As String)
        Using document As New PdfSharp.Pdf.PdfDocument()
            For Each section In Sections
                For Each page In section.Pages
                    Dim target = document.AddPage()
                    target.Width = XUnit.FromPoint(section.PageSettings.Width)
                    target.Height = XUnit.FromPoint(section.PageSettings.Height)
                    Using gfx = XGraphics.FromPdfPage(target)
                        page.Graphics.Render(gfx, section.PageSettings.Margins.All)
                    End Using
                Next
            Next
            For Each entry In DocumentInformation.CustomMetadata
                document.Info.Elements.SetString("/" & entry.Key, entry.Value)
            Next
            document.Save(filename)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
