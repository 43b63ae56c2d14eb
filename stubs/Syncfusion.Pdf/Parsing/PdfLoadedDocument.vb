' Stand-in for Syncfusion's PdfLoadedDocument: opens a PDF with PDFsharp and reads the custom
' entries of its document information.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Parsing
    Public Class PdfLoadedDocument
        Implements IDisposable

        Public ReadOnly Property DocumentInformation As New PdfDocumentInformation

        Public Sub New(path As String)
            Using document = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                For Each key In document.Info.Elements.Keys
                    Dim value = TryCast(document.Info.Elements(key), PdfString)
                    If value IsNot Nothing Then
                        DocumentInformation.CustomMetadata(key.TrimStart("/"c)) = value.Value
                    End If
                Next
            End Using
        End Sub

        ' The file is already closed once its entries are read.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
