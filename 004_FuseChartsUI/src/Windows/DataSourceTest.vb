Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    ''' <summary>
    ''' The data-source editors' Test button: reads the groups through the config being edited and
    ''' tells how many came back, or the error.
    ''' </summary>
    Friend Module DataSourceTest
        Public Sub Run(owner As Window, getDataSource As Func(Of DataSourceConfig, IDataSource), config As DataSourceConfig)
            Try
                Dim groups = getDataSource(config).GetGroups()
                MessageBox.Show(owner, $"Connected: {groups.Count} group(s) found.", owner.Title)
            Catch ex As Exception
                MessageBox.Show(owner, ex.Message, owner.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub
    End Module
End Namespace
