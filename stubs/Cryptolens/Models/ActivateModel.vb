' Stand-in for Cryptolens's activation request: the key, product and machine asking.
Namespace Models
    Public Class ActivateModel
        Public Property Key As String
        Public Property ProductId As Integer
        Public Property MachineCode As String
    End Class
End Namespace
