Namespace Models.DataSource
    ''' <summary>
    ''' Plain name and id pair with no validation. Both values are Nothing until set.
    ''' </summary>
    Public Class Group
        Public Property Name As String
        Public Property Id As String
    End Class
End Namespace
