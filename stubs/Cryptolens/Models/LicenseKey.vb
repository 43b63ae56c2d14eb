' Stand-in for a licence granted by Cryptolens: when it expires and whether it is a trial.
Namespace Models
    Public Class LicenseKey
        Public Property Expires As Date
        Public Property TrialActivation As Boolean
    End Class
End Namespace
