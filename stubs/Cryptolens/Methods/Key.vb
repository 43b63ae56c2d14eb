' Stand-in for the Cryptolens licence server (not to be had here): only the activation call that
' CryptolensLicenseService makes. It refuses every key, always.
Imports SKM.V3.Models

Namespace Methods
    Public Class Key
        Public Shared Function Activate(token As String, parameters As ActivateModel) As KeyInfoResult
            Return New KeyInfoResult With {.Result = ResultType.Error, .Message = "The licence server refused the key."}
        End Function
    End Class
End Namespace
