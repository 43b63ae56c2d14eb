Imports System.IO
Namespace Services.IO
''' <summary>
''' Thin wrapper over file-system calls, so callers depend only on IFilesystemHelper.
''' </summary>
Public Class FilesystemHelper
    Implements IFilesystemHelper
    Public Sub CopyFile(filePath As String, newPath As String) Implements IFilesystemHelper.CopyFile
        ' The True argument overwrites any existing file at newPath.
        My.Computer.FileSystem.CopyFile(filePath, newPath, True)
    End Sub

    Public Sub CreateDirectory(path As String) Implements IFilesystemHelper.CreateDirectory
        ' Also creates missing parent folders, and does nothing if the folder already exists.
        Directory.CreateDirectory(path)
    End Sub

    Public Function DirectoryExists(path As String) As Boolean Implements IFilesystemHelper.DirectoryExists
        Return Directory.Exists(path)
    End Function
End Class
End Namespace
