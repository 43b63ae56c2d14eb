' Stand-in for Cryptolens's result of a call.
Namespace Models
    Public Enum ResultType
        Success
        [Error]
    End Enum
End Namespace
