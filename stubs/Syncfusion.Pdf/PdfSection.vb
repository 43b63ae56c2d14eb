' Stand-in for Syncfusion's PdfSection: page settings shared by the pages added to it.
Public Class PdfSection
    Public ReadOnly Property PageSettings As New PdfPageSettings
    Public ReadOnly Property Pages As New PdfPageCollection(Me)
End Class
