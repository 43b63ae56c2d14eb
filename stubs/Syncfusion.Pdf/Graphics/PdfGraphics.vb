' Stand-in for Syncfusion's PdfGraphics: keeps the images drawn on a page until the document is
' saved, then draws them with PDFsharp inside the page's margins.
Imports PdfSharp.Drawing

Namespace Graphics
    Public Class PdfGraphics
        Private ReadOnly _images As New List(Of Tuple(Of PdfBitmap, XRect))

        Public Sub DrawImage(image As PdfBitmap, x As Single, y As Single, width As Single, height As Single)
            _images.Add(Tuple.Create(image, New XRect(x, y, width, height)))
        End Sub

        Friend Sub Render(gfx As XGraphics, margin As Single)
            For Each drawn In _images
                Using image = XImage.FromStream(New IO.MemoryStream(drawn.Item1.Content))
                    gfx.DrawImage(image, drawn.Item2.X + margin, drawn.Item2.Y + margin, drawn.Item2.Width, drawn.Item2.Height)
                End Using
            Next
        End Sub
    End Class
End Namespace
