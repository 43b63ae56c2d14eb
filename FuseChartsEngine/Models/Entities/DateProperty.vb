Imports System.Runtime.Serialization

Namespace Models.Entities
    <DataContract>
    Public Class DateProperty
        Inherits ExtraProperty

        ''' <summary>
        ''' DataContractSerializer goes through this setter during a load, so a load raises the
        ''' owner's notification too whenever Entity is already set.
        ''' </summary>
        <DataMember>
        Public Property [DateTime] As Date?
            Set(value As Date?)
                _dateTime = value
                ' The null-conditional lets the date be set on a property that has no owning
                ' entity, and it raises "Details" on the owner because Description depends on this
                ' value.
                Me.Entity?.FirePropertyChanged("Details")
            End Set
            Get
                Return _dateTime
            End Get
        End Property

        Sub New(entity As Entity, propertyType As PropertyType, value As Date?)
            MyBase.New(entity, propertyType)
            ' Assigns through the property and not the field, so construction raises the owner's
            ' Details notification.
            Me.DateTime = value
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                If Me.DateTime Is Nothing Then
                    Return ""
                Else
                    ' ToShortDateString follows the current culture, so the same date can read
                    ' differently on different machines.
                    Return Me.DateTime?.ToShortDateString
                End If
            End Get
        End Property

        Private _dateTime As Date?
    End Class
End Namespace
