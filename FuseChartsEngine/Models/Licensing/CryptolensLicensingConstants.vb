Namespace Models.Licensing
    ''' <summary>
    ''' Const values are compiled into the code that references them, so changing one needs that
    ''' code rebuilt.
    ''' </summary>
    Public Class CryptolensLicensingConstants
        Public Const ProductId As Integer = 0
        Public Const Uid As String = "YOUR_UID"
        Public Const Hsum As String = "YOUR_HSUM"
        Public Const RsaPublicKey As String = "YOUR_RSA_PUBLIC_KEY"
        Public Const AccessToken As String = "YOUR_ACCESS_TOKEN"
        Public Const DaysBetweenChecks As Integer = 7
    End Class
End Namespace
