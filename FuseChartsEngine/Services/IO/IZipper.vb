Namespace Services.IO

Public Interface IZipper

    ''' <summary>
    ''' Both directions take and return String, so compressed output is carried as text rather than
    ''' bytes.
    ''' </summary>
    Function Compress(text As String) As String

    Function Decompress(text As String) As String

End Interface

End Namespace
