Imports System.Runtime.Serialization

Namespace Models.Entities
    ''' <summary>
    ''' Only the two ID strings are data members, so the Entity references stay Nothing after a load
    ''' until other code sets them.
    ''' </summary>
    <DataContract>
    Public Class Control
        <DataMember>
        Public Property ControllingEntityId As String
        <DataMember>
        Public Property ControlledEntityId As String

        Public Property ControllingEntity As Entity
        Public Property ControlledEntity As Entity
    End Class
End Namespace
