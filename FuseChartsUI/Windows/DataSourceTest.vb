Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    ''' <summary>
    ''' The data-source editors' checks. Test reads the groups through the config being edited,
    ''' and with readEntities also the first group's entities, and tells how many groups came back,
    ''' or the error.
    ''' </summary>
    Friend Module DataSourceTest
        Public Sub Run(owner As Window, getDataSource As Func(Of DataSourceConfig, IDataSource), config As DataSourceConfig, Optional readEntities As Boolean = False)
            Try
                Dim source = getDataSource(config)
                Dim groups = source.GetGroups()
                If readEntities Then source.GetEntities(groups(0), New FuseChartsPack)
                MessageBox.Show(owner, $"Connected: {groups.Count} group(s) found.", owner.Title)
            Catch ex As Exception
                MessageBox.Show(owner, ex.Message, owner.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub

        ''' <summary>
        ''' A config saved without a name is dropped from the user's list, so OK asks for one.
        ''' </summary>
        Public Function NameGiven(owner As Window, name As String) As Boolean
            If Not String.IsNullOrWhiteSpace(name) Then Return True
            MessageBox.Show(owner, "Give the data source a name.", owner.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End Function
    End Module
End Namespace
