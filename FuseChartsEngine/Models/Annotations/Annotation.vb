Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace Models.Annotations
    ''' <summary>
    ''' Only members marked DataMember are serialised, so AnnotationList is not stored and is
    ''' Nothing after deserialisation. The serialiser does not run constructors or initialisers, so
    ''' a missing ShowOnChart value comes back False rather than True.
    ''' </summary>
    <DataContract()>
    Public Class Annotation
        <DataMember()>
        Public Property Id As String

        <DataMember()>
        Public Property Content As String

        <DataMember()>
        Public Property ShowOnChart As Boolean = True

        Public Property AnnotationList() As AnnotationList

        ''' <summary>
        ''' Each new annotation gets a fresh Guid string as its Id, so annotations with the same
        ''' content still have distinct Ids.
        ''' </summary>
        Public Sub New(content As String)
            Me.Content = content
            Me.Id = Guid.NewGuid.ToString
        End Sub
    End Class

    <KnownType(GetType(Annotation))>
    Public Class AnnotationList
        Inherits ObservableCollection(Of Annotation)
        Public Pack As FuseChartsPack

        Public Function GetAnnotationById(id As String) As Annotation
            ' Returns Nothing when no Id matches, and the first match when Ids repeat.
            Return Linq.Enumerable.FirstOrDefault(Me, Function(annot) annot.Id = id)
        End Function

        Public Function GetAnnotationsByIds(ids As IEnumerable(Of String)) As IEnumerable(Of Annotation)
            ' The filter is lazy: it runs on enumeration, so later changes to the list or to ids
            ' show up in the result.
            Return Linq.Enumerable.Where(Me, Function(annot) ids.Contains(annot.Id))
        End Function
    End Class
End Namespace
