' Reads launch options from the working folder. Each test runs with the working folder switched to
' a fresh one, and Dispose puts the previous folder back. As a result,
' LaunchOptionsSerialiser.Path finds only what the test itself wrote.
Imports System.IO
Imports FuseChartsLauncher
Imports Xunit

Public Class LaunchOptionsTests
    Implements IDisposable

    ''' <summary>
    ''' Captured before the constructor body changes the folder.
    ''' </summary>
    Private ReadOnly _previousFolder As String = Environment.CurrentDirectory

    Public Sub New()
        Environment.CurrentDirectory = TestFolder.Create()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _previousFolder
    End Sub

    <Fact>
    Public Sub ReadsTheKeyAndShortcutsFromTheWorkingFolder()
        File.WriteAllText(LaunchOptionsSerialiser.Path, "<LaunchOptions><LicenseKey>ABCDE-FGHIJ-KLMNO-PQRST</LicenseKey><Shortcuts>None</Shortcuts></LaunchOptions>")

        Dim options = New LaunchOptionsSerialiser().GetLaunchOptions()

        Assert.Equal("ABCDE-FGHIJ-KLMNO-PQRST", options.LicenseKey)
        Assert.Equal(LaunchOptions.ShortcutOptions.None, options.Shortcuts)
    End Sub

    <Fact>
    Public Sub ShortcutsStayCreateWhenTheFileLeavesThemOut()
        File.WriteAllText(LaunchOptionsSerialiser.Path, "<LaunchOptions><LicenseKey>ABCDE-FGHIJ-KLMNO-PQRST</LicenseKey></LaunchOptions>")

        ' A file without a Shortcuts element yields Create.
        Assert.Equal(LaunchOptions.ShortcutOptions.Create, New LaunchOptionsSerialiser().GetLaunchOptions().Shortcuts)
    End Sub

    <Fact>
    Public Sub NoFileGivesNothing()
        ' With no file, the serialiser returns Nothing rather than defaults.
        Assert.Null(New LaunchOptionsSerialiser().GetLaunchOptions())
    End Sub
End Class
