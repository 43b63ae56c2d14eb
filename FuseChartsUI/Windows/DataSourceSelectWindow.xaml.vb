' Keeps the user's data source list and lets the user pick one. The list lives in the user config,
' which is read once at construction. New, Edit and Remove change the list in place and save the
' whole config at once, so those changes stay even if the window is cancelled. Each edit opens the
' editor the factory gives for the config's type, and an editor returning Nothing means cancel.
Imports FuseChartsEngine
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.UserConfig
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.DataSources

Namespace Windows
    ''' <summary>
    ''' Lists the data sources kept in the user config, adds, edits and removes them through their
    ''' editors (saving each change), and returns the one chosen.
    ''' </summary>
    Public Class DataSourceSelectWindow
        Implements IDataSourceSelectWindow

        Private ReadOnly _configService As IUserConfigService
        Private ReadOnly _editorFactory As Func(Of DataSourceType, IDataSourceConfigEditorWindow)
        Private ReadOnly _userConfig As UserConfigModel

        Public Sub New(configService As IUserConfigService, editorFactory As Func(Of DataSourceType, IDataSourceConfigEditorWindow))
            InitializeComponent()
            _configService = configService
            _editorFactory = editorFactory
            _userConfig = configService.GetConfig()
            ' A config without a list gets an empty one, so Configs is never Nothing afterwards.
            If _userConfig.DataSourcesConfigList Is Nothing Then _userConfig.DataSourcesConfigList = New DataSourceConfigList
            ConfigList.ItemsSource = _userConfig.DataSourcesConfigList.Configs
            TypeChoice.ItemsSource = [Enum].GetValues(GetType(DataSourceType))
            ' Selecting the first type means New always has a type to pass to the factory.
            TypeChoice.SelectedIndex = 0
        End Sub

        Private ReadOnly Property Configs As IList(Of DataSourceConfig)
            Get
                Return _userConfig.DataSourcesConfigList.Configs
            End Get
        End Property

        Public Overloads Function ShowDialog() As DataSourceConfig Implements IDataSourceSelectWindow.ShowDialog
            ' Returns Nothing on cancel; OK closes only when an item is selected.
            Return If(MyBase.ShowDialog() = True, DirectCast(ConfigList.SelectedItem, DataSourceConfig), Nothing)
        End Function

        Private Sub NewClick(sender As Object, e As RoutedEventArgs)
            Dim config = _editorFactory(DirectCast(TypeChoice.SelectedItem, DataSourceType)).NewConfigDialog()
            If config Is Nothing Then Return
            Configs.Add(config)
            ConfigList.SelectedItem = config
            _configService.SaveConfig(_userConfig)
        End Sub

        Private Sub EditClick(sender As Object, e As RoutedEventArgs)
            Dim selected = DirectCast(ConfigList.SelectedItem, DataSourceConfig)
            If selected Is Nothing Then Return
            Dim config = _editorFactory(selected.Type).EditConfigDialog(selected)
            If config Is Nothing Then Return
            ' The edited copy goes in at the old config's index, so the order is kept. The list
            ' then selects the copy, since the old object is no longer in it.
            Configs(Configs.IndexOf(selected)) = config
            ConfigList.SelectedItem = config
            _configService.SaveConfig(_userConfig)
        End Sub

        Private Sub RemoveClick(sender As Object, e As RoutedEventArgs)
            If ConfigList.SelectedItem Is Nothing Then Return
            Configs.Remove(DirectCast(ConfigList.SelectedItem, DataSourceConfig))
            _configService.SaveConfig(_userConfig)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            If ConfigList.SelectedItem IsNot Nothing Then DialogResult = True
        End Sub
    End Class
End Namespace
