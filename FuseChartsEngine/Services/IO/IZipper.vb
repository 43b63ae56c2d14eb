Namespace Services.IO

Public Interface IZipper

    ''' <summary>
    ''' Both directions take and return String, so compressed output is carried as text rather than
    ''' bytes.
    ''' </summary>
    Function Compress(aString As String) As String

    Function Decompress(aString As String) As String

End Interface

End Namespace
