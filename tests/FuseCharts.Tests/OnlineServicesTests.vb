Imports System.Configuration.Provider
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.Logging
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Ticketing
Imports Xunit

Public Class OnlineServicesTests
    Private ReadOnly _restClientFactory As New RestClientFactory
    Private ReadOnly _fuseChartsResolver As New EndpointResolver("fusecharts", _restClientFactory)
    Private ReadOnly _melneniaResolver As New EndpointResolver("melnenia", _restClientFactory)

    ''' <summary>
    ''' The running program's version, which the test host can't give.
    ''' </summary>
    Private Class AssemblyHelperDouble
        Implements IAssemblyHelper
        Public Property Version As Version
        Public Function GetVersion() As Version Implements IAssemblyHelper.GetVersion
            Return Version
        End Function
    End Class

    <Fact>
    Public Sub ResolverFindsAnIdAndASubIdAndRefusesAnUnknownId()
        Assert.Equal($"{ServerUrl}/version", _fuseChartsResolver.ResolveHttpEndpoint("current_version_url").ToString())
        ' An endpoint can be looked up by an id alone or by an id and a sub-id.
        Assert.Equal($"{ServerUrl}/support", _melneniaResolver.ResolveHttpEndpoint("support", "base_url").ToString())
        ' An unknown id throws ProviderException rather than returning Nothing.
        Assert.Throws(Of ProviderException)(Sub() _fuseChartsResolver.ResolveHttpEndpoint("no_such_endpoint"))
    End Sub

    Private Function CheckFrom(running As String) As UpdaterModel
        Dim updater As New Updater(New AssemblyHelperDouble With {.Version = New Version(running)}, New ProductInfoProvider, _fuseChartsResolver, _restClientFactory)
        Return updater.CheckForUpdate()
    End Function

    <Fact>
    Public Sub UpdateCheckMarksOnlyANewerServedVersionNew()
        Dim update = CheckFrom("2.4.9.0")
        Assert.True(update.IsNew)
        Assert.Equal("2.5.0", update.version)

        Assert.False(CheckFrom("2.10.0.0").IsNew)
        Assert.False(CheckFrom("2.5.0.0").IsNew)
    End Sub

    <Fact>
    Public Sub PerformUpdateWritesTheDownloadOverTheFile()
        Dim update = CheckFrom("1.0.0.0")
        Dim exe = Path.Combine(TestFolder.Create(), "FuseCharts.exe")
        File.WriteAllText(exe, "the old program")

        Dim updater As New Updater(New AssemblyHelperDouble With {.Version = New Version("1.0.0.0")}, New ProductInfoProvider, _fuseChartsResolver, _restClientFactory)
        updater.PerformUpdate(update, exe)

        ' The expected bytes are fetched again from the same URL.
        Assert.Equal(New WebClient().DownloadData(update.download), File.ReadAllBytes(exe))

        ' A missing download, or one on another server, leaves the program as it was.
        File.WriteAllText(exe, "the old program")
        ' xUnit's Assert.Throws demands the exact type, so each of these failures must be a plain
        ' Exception.
        update.download = $"{ServerUrl}/download/FuseCharts-9.9.9.exe"
        Assert.Throws(Of Exception)(Sub() updater.PerformUpdate(update, exe))
        ' The port is the same, but the host is localhost instead of 127.0.0.1.
        update.download = "http://localhost:8765/download/FuseCharts-2.5.0.exe"
        Assert.Throws(Of Exception)(Sub() updater.PerformUpdate(update, exe))
        Assert.Equal("the old program", File.ReadAllText(exe))
    End Sub

    Private Shared Function KeptTickets() As String()
        Return Directory.GetFiles(Environment.GetEnvironmentVariable("FUSECHARTS_TICKETS"), "*.json").Select(AddressOf File.ReadAllText).ToArray()
    End Function

    <Fact>
    Public Sub TicketIsLodgedWithItsAttachmentAndTheLog()
        Dim attachment = Path.Combine(TestFolder.Create(), "screenshot.png")
        File.WriteAllText(attachment, "picture")
        ' Appending nothing makes sure the log file exists without changing it.
        File.AppendAllText(LoggingHelper.LogPath(), "")
        Dim subject = $"Chart will not print {Guid.NewGuid()}"
        Dim lodger As New TicketLodger(_melneniaResolver, New AssemblyHelperDouble With {.Version = New Version("2.4.0.0")})

        Assert.True(lodger.LodgeTicket(subject, "Nothing happens.", "Jo Bloggs", "jo@example.com", 2, New List(Of String) From {attachment}))

        Dim ticket = KeptTickets().Single(Function(text) text.Contains(subject))
        Assert.Contains("jo@example.com", ticket)
        Assert.Contains("screenshot.png", ticket)
        ' The log file goes with the ticket, alongside the user's attachment.
        Assert.Contains("FuseDocsException.log", ticket)

        Dim bare = $"No attachments {Guid.NewGuid()}"
        ' Nothing is accepted for the attachments, and exactly one ticket is still lodged.
        Assert.True(lodger.LodgeTicket(bare, "Nothing happens.", "Jo Bloggs", "jo@example.com", 2, Nothing))
        Assert.Single(KeptTickets().Where(Function(text) text.Contains(bare)))
    End Sub

    <Fact>
    Public Sub AttachmentsOf15MegabytesAreRefusedWithoutSending()
        Dim attachment = Path.Combine(TestFolder.Create(), "huge.pdf")
        ' An upper bound of 15 * 1024 * 1024 - 1 gives 15,728,640 bytes, exactly 15 megabytes.
        File.WriteAllBytes(attachment, New Byte(15 * 1024 * 1024 - 1) {})
        Dim before = KeptTickets().Length
        Dim lodger As New TicketLodger(_melneniaResolver, New AssemblyHelperDouble With {.Version = New Version("2.4.0.0")})

        ' The warning box is closed as soon as it shows, as the user would.
        Using closer As New Timers.Timer(200)
            ' Elapsed runs on a pool thread and repeats every 200 ms until the Using block
            ' disposes the timer.
            AddHandler closer.Elapsed, Sub() CloseOpenForms()
            closer.Start()
            Assert.False(lodger.LodgeTicket("Big", "Too big.", "Jo", "jo@example.com", 1, New List(Of String) From {attachment}))
        End Using

        ' The refused lodge added no ticket.
        Assert.Equal(before, KeptTickets().Length)
    End Sub

    Private Shared Sub CloseOpenForms()
        ' The forms are copied to a list first, and BeginInvoke marshals each Close to the form's
        ' own thread.
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            form.BeginInvoke(Sub() form.Close())
        Next
    End Sub
End Class
