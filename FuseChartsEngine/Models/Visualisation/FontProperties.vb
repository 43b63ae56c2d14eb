Imports System.Windows

Namespace Models.Visualisation
    Public Class FontProperties
        Public Property PersistedFont As String
        Public Property PersistedFontSize As Double
        ''' <summary>
        ''' FontStyle and FontWeight are WPF structures, so the stored style and weight are WPF
        ''' values and not names.
        ''' </summary>
        Public Property PersistedFontStyle As FontStyle
        Public Property PersistedFontWeight As FontWeight
        Public Property PersistedFontColor As String
    End Class
End Namespace
