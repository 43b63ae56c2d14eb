Namespace Models.Licensing
''' <summary>
''' Valid is 0 by implicit numbering, so a default-initialised status reads as Valid, not None.
''' </summary>
Public Enum FuseChartsLicenseStatus
    Valid
    None
    ValidTrial
    ExpiringSoon
    TrialExpiringSoon
    Expired
    TrialExpired
    Invalid
End Enum
End Namespace
