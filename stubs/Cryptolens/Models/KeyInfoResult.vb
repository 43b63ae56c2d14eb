' Stand-in for Cryptolens's activation answer: the result, its message and the licence granted.
Namespace Models
    Public Class KeyInfoResult
        Public Property Result As ResultType
        Public Property Message As String
        Public Property LicenseKey As LicenseKey
    End Class
End Namespace
