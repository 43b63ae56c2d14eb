' Stand-in for Syncfusion's page settings, in points (A4 upright unless set).
Public Class PdfPageSettings
    Public Property Width As Single = 595
    Public Property Height As Single = 842
    Public ReadOnly Property Margins As New PdfMargins
End Class
