' Fills the form from a GreatSoft config, shows it modally and, on OK, builds a new config from
' the boxes. NewConfigDialog goes through the same path with a blank config, so creating and
' editing share one form. The type mappings have no box: they are held in _typeMappings while the
' dialog is open and put back unchanged into the result. Test builds a config the same way from
' whatever is typed, without closing the window.
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    ''' <summary>
    ''' Edits a GreatSoft data source: its name, base URI and client credentials.
    ''' </summary>
    Public Class GreatSoftConfigEditorWindow
        Implements IDataSourceConfigEditorWindow

        ''' <summary>
        ''' Turns a config into a live data source; the Test button hands it to DataSourceTest.Run.
        ''' </summary>
        Private ReadOnly _getDataSource As Func(Of DataSourceConfig, IDataSource)
        Private _typeMappings As Dictionary(Of EntityType, IList(Of String))

        Public Sub New(getDataSource As Func(Of DataSourceConfig, IDataSource))
            InitializeComponent()
            _getDataSource = getDataSource
        End Sub

        Public Function NewConfigDialog() As DataSourceConfig Implements IDataSourceConfigEditorWindow.NewConfigDialog
            Return EditConfigDialog(New GreatSoftConfig("", "", Nothing))
        End Function

        Public Function EditConfigDialog(config As DataSourceConfig) As DataSourceConfig Implements IDataSourceConfigEditorWindow.EditConfigDialog
            ' Throws InvalidCastException when given any other kind of config.
            Dim greatSoftConfig = DirectCast(config, GreatSoftConfig)
            NameBox.Text = greatSoftConfig.Name
            BaseUriBox.Text = greatSoftConfig.BaseUri
            ClientIdBox.Text = greatSoftConfig.ClientId
            ClientSecretBox.Text = greatSoftConfig.ClientSecret
            _typeMappings = greatSoftConfig.TypeMappings
            If ShowDialog() <> True Then Return Nothing
            Dim edited = ReadConfig()
            ' ReadConfig makes a new object, so the Id is copied to keep the result tied to the
            ' config it came from.
            edited.Id = config.Id
            Return edited
        End Function

        Private Function ReadConfig() As GreatSoftConfig
            Return New GreatSoftConfig(NameBox.Text, BaseUriBox.Text, Nothing) With {
                .ClientId = ClientIdBox.Text,
                .ClientSecret = ClientSecretBox.Text,
                .TypeMappings = _typeMappings}
        End Function

        Private Sub TestClick(sender As Object, e As RoutedEventArgs)
            DataSourceTest.Run(Me, _getDataSource, ReadConfig())
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            ' Setting DialogResult closes the modal window; it stays open while NameGiven returns
            ' False.
            If DataSourceTest.NameGiven(Me, NameBox.Text) Then DialogResult = True
        End Sub
    End Class
End Namespace
