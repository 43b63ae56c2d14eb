' Stand-in for a Windows Script Host shortcut: Save writes a small text file at the shortcut's
' path naming its target.
Public Class WshShortcut
    Implements IWshShortcut

    Private ReadOnly _fullName As String

    Public Property TargetPath As String Implements IWshShortcut.TargetPath

    Public Sub New(fullName As String)
        _fullName = fullName
    End Sub

    Public Sub Save() Implements IWshShortcut.Save
        IO.File.WriteAllText(_fullName, $"[InternetShortcut]{vbCrLf}URL=file:///{TargetPath}{vbCrLf}")
    End Sub
End Class
