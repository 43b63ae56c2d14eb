' Stand-in for Syncfusion's document information: the custom entries of a PDF's Info dictionary.
Public Class PdfDocumentInformation
    Public ReadOnly Property CustomMetadata As New Dictionary(Of String, String)
End Class
