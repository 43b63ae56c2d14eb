' Shows a licence status, lets the user register a key and returns whichever status was shown
' last. ShowStatus is the single place that records _status and refreshes the text and the
' Continue button, so both the opening status and each Register result go through it. ShowDialog
' returns _status however the window was closed, so the caller must check it rather than assume
' Continue was clicked.
Imports FuseChartsEngine.Models.Licensing
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.Runtime

Namespace Windows
    ''' <summary>
    ''' Shows the licence status and the machine key, registers a key, and lets the user continue
    ''' only when the status allows it.
    ''' </summary>
    Public Class LicenseWindow
        Implements ILicenseWindow

        Private ReadOnly _licenseService As ILicenseService
        Private _status As FuseChartsLicenseStatusModel

        Public Sub New(assemblyHelper As IAssemblyHelper, licenseService As ILicenseService, productInfoProvider As IProductInfoProvider)
            InitializeComponent()
            _licenseService = licenseService
            ProductText.Text = $"{productInfoProvider.ProductName} {assemblyHelper.GetVersion()}"
            MachineKeyBox.Text = licenseService.MachineKey
        End Sub

        Public Overloads Function ShowDialog(Optional licenseStatus As FuseChartsLicenseStatusModel = Nothing) As FuseChartsLicenseStatusModel Implements ILicenseWindow.ShowDialog
            ' With no status passed in, the service is asked for the current one.
            ShowStatus(If(licenseStatus, _licenseService.GetLicenseStatus()))
            KeyBox.Text = _status.LicenseKey
            MyBase.ShowDialog()
            Return _status
        End Function

        Private Sub ShowStatus(status As FuseChartsLicenseStatusModel)
            _status = status
            StatusText.Text = _licenseService.GetStatusDescription(status.LicenseStatus)
            ExpiryText.Text = If(status.Expiry.HasValue, $"Expires {status.Expiry.Value:d}", "")
            ' Continue stays disabled until a status with CanProceed is shown, for example one
            ' returned by Register.
            ContinueButton.IsEnabled = status.CanProceed
        End Sub

        Private Sub RegisterClick(sender As Object, e As RoutedEventArgs)
            ShowStatus(_licenseService.Register(KeyBox.Text))
        End Sub

        Private Sub ContinueClick(sender As Object, e As RoutedEventArgs)
            Close()
        End Sub
    End Class
End Namespace
