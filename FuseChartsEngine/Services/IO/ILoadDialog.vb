Namespace Services.IO

Public Interface ILoadDialog

    ''' <summary>
    ''' fileTypes defaults to FileTypes.Pdf when omitted, so other file kinds need an explicit
    ''' argument.
    ''' </summary>
    Function GetLoadPath(Optional ByVal fileTypes As FileTypes = FileTypes.Pdf) As String

End Interface

End Namespace
