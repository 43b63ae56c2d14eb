Imports System.IO

''' <summary>
''' Keeps the licence key the user registered in a file, so later starts can check it again.
''' </summary>
Public Class CryptolensSerializer

    Public Sub Save(licenseKey As String, path As String)
        File.WriteAllText(path, licenseKey)
    End Sub

    ''' <summary>
    ''' Nothing when no key has been kept.
    ''' </summary>
    Public Function Load(path As String) As String
        If Not File.Exists(path) Then Return Nothing
        Return File.ReadAllText(path).Trim()
    End Function
End Class
