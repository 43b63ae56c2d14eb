' Stand-in for Syncfusion's page collection of a section.
Public Class PdfPageCollection
    Inherits List(Of PdfPage)

    Private ReadOnly _section As PdfSection

    Public Sub New(section As PdfSection)
        _section = section
    End Sub

    Public Overloads Function Add() As PdfPage
        Dim page As New PdfPage(_section)
        MyBase.Add(page)
        Return page
    End Function
End Class
