Imports System.IO
Imports Xunit

' Tests move the user's folders through process-wide environment variables, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new empty folder under the system's temporary folder for one test's files.
''' </summary>
Public Module TestFolder
    Public Function Create() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "FuseChartsTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function
End Module
