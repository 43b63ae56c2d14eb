Imports FuseChartsEngine.Models.Licensing

Namespace Services.Licensing

Public Interface ILicenseService

    ReadOnly Property MachineKey() As String

    Function GetLicenseStatus(Optional oemLicense As String = Nothing) As FuseChartsLicenseStatusModel

    ''' <summary>
    ''' Maps a bare enum value to text, while GetLicenseStatus and Register return the fuller status
    ''' model.
    ''' </summary>
    Function GetStatusDescription(status As FuseChartsLicenseStatus) As String

    Function ValidFormat(licenseKey As String) As Boolean

    ''' <summary>
    ''' Returns the same model type as GetLicenseStatus, so the state after registering can be read
    ''' straight from the result.
    ''' </summary>
    Function Register(licenseKey As String) As FuseChartsLicenseStatusModel

    Sub Initialise()

End Interface

End Namespace
