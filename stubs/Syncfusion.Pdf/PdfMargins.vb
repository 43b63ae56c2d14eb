' Stand-in for Syncfusion's margins: one margin on every side, in points.
Public Class PdfMargins
    Public Property All As Single
End Class
