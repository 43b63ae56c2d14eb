Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports FuseChartsEngine.Models.Licensing
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.Runtime
Imports SKM.V3.Methods
Imports SKM.V3.Models

Namespace Services
    ''' <summary>
    ''' Checks licence keys with the Cryptolens licence server. The key comes from the launcher
    ''' (OEM) or from the one the user registered, which is kept under the app data folder.
    ''' </summary>
    Public Class CryptolensLicenseService
        Implements ILicenseService

        Private ReadOnly _serializer As CryptolensSerializer
        Private ReadOnly _filesystemService As IFilesystemService
        Private ReadOnly _productInfoProvider As IProductInfoProvider

        Public Sub New(serializer As CryptolensSerializer, filesystemService As IFilesystemService, productInfoProvider As IProductInfoProvider)
            _serializer = serializer
            _filesystemService = filesystemService
            _productInfoProvider = productInfoProvider
        End Sub

        Private ReadOnly Property LicensePath As String
            Get
                Return $"{_filesystemService.AppDataPath}\license.key"
            End Get
        End Property

        ''' <summary>
        ''' A hash of the machine and user names, the same on every start.
        ''' </summary>
        Public ReadOnly Property MachineKey As String Implements ILicenseService.MachineKey
            Get
                Using sha = SHA256.Create()
                    Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes($"{Environment.MachineName}|{Environment.UserName}"))
                    Return BitConverter.ToString(hash, 0, 8)
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Nothing to prepare: the kept key is read on each check, from the folder that the
        ''' filesystem service creates.
        ''' </summary>
        Public Sub Initialise() Implements ILicenseService.Initialise
        End Sub

        ''' <summary>
        ''' Four groups of five letters or digits, e.g. ABCDE-FGHIJ-KLMNO-PQRST.
        ''' </summary>
        Public Function ValidFormat(licenseKey As String) As Boolean Implements ILicenseService.ValidFormat
            Return licenseKey IsNot Nothing AndAlso Regex.IsMatch(licenseKey.Trim(), "^[A-Za-z0-9]{5}(-[A-Za-z0-9]{5}){3}$")
        End Function

        Public Function GetLicenseStatus(Optional oemLicense As String = Nothing) As FuseChartsLicenseStatusModel Implements ILicenseService.GetLicenseStatus
            Dim licenseKey = If(String.IsNullOrWhiteSpace(oemLicense), _serializer.Load(LicensePath), oemLicense)
            If String.IsNullOrWhiteSpace(licenseKey) Then
                Return New FuseChartsLicenseStatusModel With {.LicenseStatus = FuseChartsLicenseStatus.None}
            End If
            Return Activate(licenseKey)
        End Function

        ''' <summary>
        ''' A malformed key is refused without asking the server; a well-formed one is kept for
        ''' later starts, whatever the server answers.
        ''' </summary>
        Public Function Register(licenseKey As String) As FuseChartsLicenseStatusModel Implements ILicenseService.Register
            If Not ValidFormat(licenseKey) Then
                Return New FuseChartsLicenseStatusModel With {.LicenseKey = licenseKey, .LicenseStatus = FuseChartsLicenseStatus.Invalid}
            End If
            _serializer.Save(licenseKey.Trim(), LicensePath)
            Return Activate(licenseKey.Trim())
        End Function

        ''' <summary>
        ''' A licence that ends before the next check is expiring soon: the user may go on but is
        ''' shown the prompt.
        ''' </summary>
        Private Function Activate(licenseKey As String) As FuseChartsLicenseStatusModel
            Dim model As New FuseChartsLicenseStatusModel With {.LicenseKey = licenseKey}
            Dim result = Key.Activate(CryptolensLicensingConstants.AccessToken, New ActivateModel With {
                .Key = licenseKey,
                .ProductId = CryptolensLicensingConstants.ProductId,
                .MachineCode = MachineKey})

            If result Is Nothing OrElse result.Result <> ResultType.Success OrElse result.LicenseKey Is Nothing Then
                model.LicenseStatus = FuseChartsLicenseStatus.Invalid
                Return model
            End If

            Dim license = result.LicenseKey
            Dim trial = license.TrialActivation
            model.Expiry = license.Expires
            If license.Expires < Date.Now Then
                model.LicenseStatus = If(trial, FuseChartsLicenseStatus.TrialExpired, FuseChartsLicenseStatus.Expired)
            ElseIf license.Expires < Date.Now.AddDays(CryptolensLicensingConstants.DaysBetweenChecks) Then
                model.LicenseStatus = If(trial, FuseChartsLicenseStatus.TrialExpiringSoon, FuseChartsLicenseStatus.ExpiringSoon)
                model.CanProceed = True
            Else
                model.LicenseStatus = If(trial, FuseChartsLicenseStatus.ValidTrial, FuseChartsLicenseStatus.Valid)
                model.CanProceed = True
                model.ShowPrompt = False
            End If
            Return model
        End Function

        Public Function GetStatusDescription(status As FuseChartsLicenseStatus) As String Implements ILicenseService.GetStatusDescription
            Dim product = _productInfoProvider.SimpleProductName
            Select Case status
                Case FuseChartsLicenseStatus.Valid
                    Return $"Your {product} licence is valid."
                Case FuseChartsLicenseStatus.ValidTrial
                    Return $"Your {product} trial is valid."
                Case FuseChartsLicenseStatus.ExpiringSoon
                    Return $"Your {product} licence expires soon. Please renew it."
                Case FuseChartsLicenseStatus.TrialExpiringSoon
                    Return $"Your {product} trial expires soon. Please purchase a licence."
                Case FuseChartsLicenseStatus.Expired
                    Return $"Your {product} licence has expired. Please renew it to continue."
                Case FuseChartsLicenseStatus.TrialExpired
                    Return $"Your {product} trial has expired. Please purchase a licence to continue."
                Case FuseChartsLicenseStatus.Invalid
                    Return "The licence key is not valid. Please check it and try again."
                Case Else
                    Return $"{product} is not licensed. Please enter your licence key."
            End Select
        End Function
    End Class
End Namespace
