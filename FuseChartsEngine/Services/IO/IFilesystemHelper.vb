Imports System.IO

Namespace Services.IO

Public Interface IFilesystemHelper

    ''' <summary>
    ''' Argument order is the source path first, then the destination path.
    ''' </summary>
    Sub CopyFile(filePath As String, newPath As String)

    Sub CreateDirectory(path As String)

    Function DirectoryExists(path As String) As Boolean

End Interface

End Namespace
