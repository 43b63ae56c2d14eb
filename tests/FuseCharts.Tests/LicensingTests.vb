' Checks the licence check across program starts. The constructor points the config home at a
' fresh folder and initialises one filesystem service. Start then builds a new licence service,
' window double and manager on every call, so two calls to Start act as two program starts that
' share only what was stored in that folder. Initialise runs before LicenseCheck on each start.
Imports FuseChartsCryptolens
Imports FuseChartsCryptolens.Services
Imports FuseChartsEngine.Models.Licensing
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.Runtime
Imports Xunit

Public Class LicensingTests
    Private ReadOnly _filesystemService As FilesystemService

    ''' <summary>
    ''' Stands in for the WPF licence window: keeps the status it is shown and, like a user, may
    ''' register a key before closing.
    ''' </summary>
    Private Class LicenseWindowDouble
        Implements ILicenseWindow
        Private ReadOnly _licenseService As ILicenseService
        Private ReadOnly _keyToEnter As String
        Public Property Shown As FuseChartsLicenseStatusModel

        Public Sub New(licenseService As ILicenseService, keyToEnter As String)
            _licenseService = licenseService
            _keyToEnter = keyToEnter
        End Sub

        Public Function ShowDialog(Optional licenseStatus As FuseChartsLicenseStatusModel = Nothing) As FuseChartsLicenseStatusModel Implements ILicenseWindow.ShowDialog
            Shown = licenseStatus
            ' With no key to enter, the window closes and returns the status it was shown;
            ' otherwise it registers the key and returns the service's answer.
            Return If(_keyToEnter Is Nothing, licenseStatus, _licenseService.Register(_keyToEnter))
        End Function
    End Class

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", TestFolder.Create())
        _filesystemService = New FilesystemService(New ProductInfoProvider)
        _filesystemService.Initialise()
    End Sub

    ''' <summary>
    ''' One start: the licence check as InfrastructureSetup joins it, with the user entering
    ''' keyToEnter in the window.
    ''' </summary>
    Private Function Start(keyToEnter As String, ByRef window As LicenseWindowDouble) As Boolean
        Dim licenseService As New CryptolensLicenseService(New CryptolensSerializer, _filesystemService, New ProductInfoProvider)
        Dim shownWindow As New LicenseWindowDouble(licenseService, keyToEnter)
        ' Handed out ByRef, so after two starts the test sees the second start's window.
        window = shownWindow
        Dim manager As New LicenseManager(licenseService, Function() shownWindow)
        manager.Initialise()
        Return manager.LicenseCheck()
    End Function

    <Fact>
    Public Sub WithoutAKeyTheWindowIsShownAndTheCheckFails()
        Dim window As LicenseWindowDouble = Nothing

        Assert.False(Start(Nothing, window))

        Assert.Equal(FuseChartsLicenseStatus.None, window.Shown.LicenseStatus)
    End Sub

    <Fact>
    Public Sub WellFormedKeyIsRefusedYetKeptForTheNextStart()
        Dim window As LicenseWindowDouble = Nothing

        ' The first start registers a well-formed key that is refused. The second start enters
        ' nothing and shows that key again, marked Invalid.
        Assert.False(Start("ABCDE-FGHIJ-KLMNO-PQRST", window))
        Assert.False(Start(Nothing, window))

        Assert.Equal(FuseChartsLicenseStatus.Invalid, window.Shown.LicenseStatus)
        Assert.Equal("ABCDE-FGHIJ-KLMNO-PQRST", window.Shown.LicenseKey)
    End Sub

    <Fact>
    Public Sub MalformedKeyIsRefusedAndNotKept()
        Dim window As LicenseWindowDouble = Nothing

        ' A malformed key leaves nothing behind: the next start shows None, as if no key had ever
        ' been entered.
        Assert.False(Start("not a key", window))
        Assert.False(Start(Nothing, window))

        Assert.Equal(FuseChartsLicenseStatus.None, window.Shown.LicenseStatus)
    End Sub
End Class
