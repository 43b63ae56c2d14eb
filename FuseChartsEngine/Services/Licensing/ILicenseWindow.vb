Imports FuseChartsEngine.Models.Licensing

Namespace Services.Licensing

Public Interface ILicenseWindow

    ''' <summary>
    ''' licenseStatus is optional, defaulting to Nothing, and the result is the same model type that
    ''' ILicenseService.Register returns.
    ''' </summary>
    Function ShowDialog(Optional licenseStatus As FuseChartsLicenseStatusModel = Nothing) As FuseChartsLicenseStatusModel

End Interface

End Namespace
