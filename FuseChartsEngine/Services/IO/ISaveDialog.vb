Namespace Services.IO

Public Interface ISaveDialog

    ''' <summary>
    ''' Receives the pack alongside the file type, which defaults to FileTypes.Pdf, when choosing a
    ''' save path.
    ''' </summary>
    Function GetSavePath(pack As Models.FuseChartsPack, Optional ByVal fileTypes As FileTypes = fileTypes.Pdf) As String

End Interface

End Namespace
