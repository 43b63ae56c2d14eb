' Fronts the license service: Initialise passes straight through, and ShowLicense opens a new
' license window with no model. LicenseCheck asks the service for a status and shows a window only
' when that status asks for a prompt.
Namespace Services.Licensing
Public Class LicenseManager
    Implements ILicenseManager

    Private ReadOnly _licenseService As ILicenseService
    Private ReadOnly _licenseWindowFactory As Func(Of ILicenseWindow)

    Public Sub New(licenseService As ILicenseService, licenseWindowFactory As Func(Of ILicenseWindow))
        _licenseService = licenseService
        _licenseWindowFactory = licenseWindowFactory
    End Sub


    Public Sub Initialise() Implements ILicenseManager.Initialise
        _licenseService.Initialise()
    End Sub

    Public Sub ShowLicense() Implements ILicenseManager.ShowLicense
        Dim window = _licenseWindowFactory.Invoke()
        window.ShowDialog(Nothing)
    End Sub

    Public Function LicenseCheck(Optional oemLicense As String = Nothing) As Boolean Implements ILicenseManager.LicenseCheck
        Dim licenseModel = _licenseService.GetLicenseStatus(oemLicense)

        If licenseModel.ShowPrompt Then
            Dim window = _licenseWindowFactory.Invoke()
            ' The window's returned model replaces the service's, so its CanProceed decides the
            ' result.
            licenseModel = window.ShowDialog(licenseModel)
        End If

        Return licenseModel.CanProceed
    End Function
End Class

End Namespace
