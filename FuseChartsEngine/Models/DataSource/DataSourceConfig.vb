Imports System.Runtime.Serialization

Namespace Models.DataSource
    ''' <summary>
    ''' Base class for every data-source setting. The KnownType list names the subclasses the
    ''' serialiser accepts where the declared type is DataSourceConfig.
    ''' </summary>
    <DataContract()>
    <KnownType(GetType(CSVConfig))>
    <KnownType(GetType(GreatSoftConfig))>
    Public MustInherit Class DataSourceConfig

        ''' <summary>
        ''' Leaves Name, Id and Type unset.
        ''' </summary>
        Sub New()

        End Sub
        Sub New(name As String, type As DataSourceType)
            Me.Name = name
            ' A new Guid on each construction keeps Ids unique even when names repeat.
            ' Deserialised configs keep their stored Id.
            Me.Id = Guid.NewGuid.ToString
            Me.Type = type
        End Sub

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Id As String
        <DataMember()>
        Public Property Type As DataSourceType
    End Class

End Namespace
