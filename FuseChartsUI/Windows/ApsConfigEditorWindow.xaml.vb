' Edits one APS data source config in a modal dialog and hands back a new config built from the
' boxes, or Nothing on cancel. EditConfigDialog fills the boxes, ShowDialog blocks, and ReadConfig
' builds the result. Test also goes through ReadConfig, so it checks what is typed rather than
' what was saved. Type mappings have no box, so they are carried through unchanged in a field.
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    ''' <summary>
    ''' Edits an APS data source: its name, the server (or a whole connection string when no
    ''' server is given) and the query type.
    ''' </summary>
    Public Class ApsConfigEditorWindow
        Implements IDataSourceConfigEditorWindow

        Private ReadOnly _getDataSource As Func(Of DataSourceConfig, IDataSource)
        Private _typeMappings As Dictionary(Of EntityType, IList(Of String))

        Public Sub New(getDataSource As Func(Of DataSourceConfig, IDataSource))
            InitializeComponent()
            _getDataSource = getDataSource
            QueryTypeBox.ItemsSource = [Enum].GetValues(GetType(ApsQueryType))
        End Sub

        Public Function NewConfigDialog() As DataSourceConfig Implements IDataSourceConfigEditorWindow.NewConfigDialog
            Return EditConfigDialog(New ApsConfig("", "", ApsQueryType.Debtor))
        End Function

        Public Function EditConfigDialog(config As DataSourceConfig) As DataSourceConfig Implements IDataSourceConfigEditorWindow.EditConfigDialog
            Dim apsConfig = DirectCast(config, ApsConfig)
            NameBox.Text = apsConfig.Name
            ServerBox.Text = apsConfig.Server
            ' The connection string box is filled only when the config has no server, which
            ' matches how ReadConfig chooses a constructor.
            ConnectionStringBox.Text = If(apsConfig.Server Is Nothing, apsConfig.ConnectionString, "")
            QueryTypeBox.SelectedItem = apsConfig.QueryType
            _typeMappings = apsConfig.TypeMappings
            If ShowDialog() <> True Then Return Nothing
            Dim edited = ReadConfig()
            edited.Id = config.Id
            Return edited
        End Function

        Private Function ReadConfig() As ApsConfig
            Dim queryType = DirectCast(QueryTypeBox.SelectedItem, ApsQueryType)
            ' A blank or whitespace-only server picks the connection-string constructor, whose
            ' arguments run name, query type, connection string. With a server such as "db1"
            ' typed, the server constructor is used and any connection string typed is dropped.
            Dim config = If(String.IsNullOrWhiteSpace(ServerBox.Text),
                New ApsConfig(NameBox.Text, queryType, ConnectionStringBox.Text),
                New ApsConfig(NameBox.Text, ServerBox.Text, queryType))
            config.TypeMappings = _typeMappings
            Return config
        End Function

        Private Sub TestClick(sender As Object, e As RoutedEventArgs)
            DataSourceTest.Run(Me, _getDataSource, ReadConfig())
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            If DataSourceTest.NameGiven(Me, NameBox.Text) Then DialogResult = True
        End Sub
    End Class
End Namespace
