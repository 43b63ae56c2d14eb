Namespace Models.Visualisation
    Public Class ChartEntityNode
        Inherits ChartNode

        ''' <summary>
        ''' Each tuple holds a parent id, whether the link is ownership or control, and a further
        ''' string. The list is Nothing until assigned.
        ''' </summary>
        Public Property ParentIds As LinkedList(Of Tuple(Of String, ParentType, String))

        ''' <summary>
        ''' An alias for the ReferenceId in ChartNode: reading or writing either changes the same
        ''' value. This setter raises no change notification.
        ''' </summary>
        Public Property EntityId As String
            Get
                Return ReferenceId
            End Get
            Set(value As String)
                ReferenceId = value
            End Set
        End Property
        Private _name As String
        Public Enum ParentType
            Owner
            Control
        End Enum
        ''' <summary>
        ''' Every assignment raises a notification, even when the value is unchanged. The string
        ''' passed must match the property name, or bindings will not refresh.
        ''' </summary>
        Public Property Name As String
            Get
                Return Me._name
            End Get
            Set(value As String)
                Me._name = value
                FirePropertyChanged("Name")
            End Set
        End Property
        Private _entityDetails As String
        Public Property EntityDetails As String
            Get
                Return Me._entityDetails
            End Get
            Set(value As String)
                Me._entityDetails = value
                FirePropertyChanged("EntityDetails")
            End Set
        End Property
    End Class
End Namespace
