Namespace Models.Visualisation
    Public Class ChartAnnotationNode
        Inherits ChartNode

        ''' <summary>
        ''' Shares storage with ReferenceId, which ties the node to an Annotation's Id. Setting it
        ''' raises no notification.
        ''' </summary>
        Public Property AnnotationId As String
            Get
                Return ReferenceId
            End Get
            Set(value As String)
                ReferenceId = value
            End Set
        End Property

        Private _content As String
        ''' <summary>
        ''' Each assignment raises a notification so bound views redraw. The value is kept in the
        ''' node's own field.
        ''' </summary>
        Public Property Content As String
            Get
                Return Me._content
            End Get
            Set(value As String)
                Me._content = value
                FirePropertyChanged("Content")
            End Set
        End Property
    End Class
End Namespace
