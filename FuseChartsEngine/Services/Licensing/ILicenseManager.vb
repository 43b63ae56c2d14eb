Namespace Services.Licensing

Public Interface ILicenseManager

    Sub Initialise()
    ''' <summary>
    ''' Returns only a Boolean, unlike ILicenseService.GetLicenseStatus, which takes the same
    ''' optional oemLicense but returns a status model.
    ''' </summary>
    Function LicenseCheck(Optional oemLicense As String = Nothing) As Boolean
    Sub ShowLicense()

End Interface

End Namespace
