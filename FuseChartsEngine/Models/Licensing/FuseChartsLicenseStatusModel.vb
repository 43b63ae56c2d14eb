Namespace Models.Licensing
    Public Class FuseChartsLicenseStatusModel
        Public Property LicenseStatus As FuseChartsLicenseStatus
        Public Property LicenseKey As String

        ''' <summary>
        ''' Computed on each read rather than stored. It is True only for the three trial statuses
        ''' and False for every other status.
        ''' </summary>
        Public ReadOnly Property IsTrial As Boolean
            Get
                Return LicenseStatus = FuseChartsLicenseStatus.ValidTrial OrElse LicenseStatus = FuseChartsLicenseStatus.TrialExpiringSoon OrElse LicenseStatus = FuseChartsLicenseStatus.TrialExpired
            End Get
        End Property
        ''' <summary>
        ''' Nullable, so a status with no expiry is represented by Nothing.
        ''' </summary>
        Public Property Expiry As Date?
        ''' <summary>
        ''' Until these are set, a fresh model reports that it cannot proceed and that the prompt
        ''' should show.
        ''' </summary>
        Public Property CanProceed As Boolean = False
        Public Property ShowPrompt As Boolean = True

    End Class
End Namespace
