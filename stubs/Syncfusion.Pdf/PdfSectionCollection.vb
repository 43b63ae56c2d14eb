' Stand-in for Syncfusion's section collection.
Public Class PdfSectionCollection
    Inherits List(Of PdfSection)

    Public Overloads Function Add() As PdfSection
        Dim section As New PdfSection
        MyBase.Add(section)
        Return section
    End Function
End Class
