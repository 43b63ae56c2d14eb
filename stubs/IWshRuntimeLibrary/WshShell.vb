' Stand-in for the Windows Script Host's WshShell (COM is not to be had here): only CreateShortcut.
Public Class WshShell
    Public Function CreateShortcut(pathLink As String) As IWshShortcut
        Return New WshShortcut(pathLink)
    End Function
End Class
