' Reads LaunchOptions from an XML file through XmlSerializer, and returns Nothing when the file is
' absent.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class LaunchOptionsSerialiser
    ''' <summary>
    ''' This is a relative path, so it is resolved against the process's current directory.
    ''' </summary>
    Public Const Path As String = "LaunchOptions.xml"

    Public Function GetLaunchOptions() As LaunchOptions
        Dim result As LaunchOptions = Nothing
        If File.Exists(Path) Then
            Using fileStream As FileStream = File.OpenRead(Path)
                Dim serialiser As New XmlSerializer(GetType(LaunchOptions))
                Using xmlReader As XmlReader = XmlReader.Create(fileStream)
                    result = serialiser.Deserialize(xmlReader)
                End Using
            End Using
        End If
        Return result
    End Function

End Class
