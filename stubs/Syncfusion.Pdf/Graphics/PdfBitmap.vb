' Stand-in for Syncfusion's PdfBitmap: the bytes of an image file (PNG or JPEG).
Namespace Graphics
    Public Class PdfBitmap
        Implements IDisposable

        Friend ReadOnly Property Content As Byte()

        Public Sub New(path As String)
            Content = IO.File.ReadAllBytes(path)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
