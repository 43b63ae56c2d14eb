Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Resources

Namespace Models.UserConfig
    ''' <summary>
    ''' Has no DataContract attribute, so DataContractSerializer writes each public read-write
    ''' property to userconfig.xml.
    ''' </summary>
    Public Class UserConfigModel
        Public Property ResourcesPackList As ResourcesPackList
        Public Property DataSourcesConfigList As DataSourceConfigList
        Public Property EulaVersion As Integer
    End Class
End Namespace
