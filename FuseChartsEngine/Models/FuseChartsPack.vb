Imports System.Data.Odbc
Imports System.Runtime.Serialization
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities.EntityType
Imports FuseChartsEngine.Services.DataSources

Namespace Models
    ''' <summary>
    ''' Opting in with DataContract means only members marked DataMember are written when a pack is
    ''' serialised, so any new persisted property needs the attribute too.
    ''' </summary>
    <DataContract()>
    Public Class FuseChartsPack
        <DataMember()>
        Public Property GroupName As String
        <DataMember()>
        Public Property EntityList As Entities.EntityList
        <DataMember()>
        Public Property AnnotationList As Annotations.AnnotationList
        <DataMember()>
        Public Property Chart As Visualisation.Chart
        <DataMember()>
        Public Property SchemaVersion As Integer
        <DataMember()>
        Public Property FuseChartsVersion As String
        <DataMember()>
        Public Property ResourcePackId As String
        ''' <summary>
        ''' SavedHash and SaveLocation have no DataMember, so the serialiser skips them and they are
        ''' Nothing on a deserialised pack.
        ''' </summary>
        Public Property SavedHash As String
        Public Property SaveLocation As String
    End Class
End Namespace
