' Edits one CSV data source config in a modal dialog: its name, the file path (typed or picked
' through Browse) and the headings of the five columns. EditConfigDialog copies the config into
' the boxes, ShowDialog blocks, and ReadConfig builds a fresh config from them. Test uses
' ReadConfig too, so it checks the unsaved values. Cancel returns Nothing.
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Services.DataSources
Imports Microsoft.Win32

Namespace Windows
    ''' <summary>
    ''' Edits a CSV data source: its name, file and the five column headings.
    ''' </summary>
    Public Class CSVConfigEditorWindow
        Implements IDataSourceConfigEditorWindow

        Private ReadOnly _getDataSource As Func(Of DataSourceConfig, IDataSource)

        Public Sub New(getDataSource As Func(Of DataSourceConfig, IDataSource))
            InitializeComponent()
            _getDataSource = getDataSource
        End Sub

        Public Function NewConfigDialog() As DataSourceConfig Implements IDataSourceConfigEditorWindow.NewConfigDialog
            ' A blank config goes through the same path as an edit, so the heading boxes start
            ' with whatever the new config sets.
            Return EditConfigDialog(New CSVConfig("", ""))
        End Function

        Public Function EditConfigDialog(config As DataSourceConfig) As DataSourceConfig Implements IDataSourceConfigEditorWindow.EditConfigDialog
            Dim csvConfig = DirectCast(config, CSVConfig)
            NameBox.Text = csvConfig.Name
            PathBox.Text = csvConfig.Pathname
            NameHeadingBox.Text = csvConfig.NameHeading
            EntityTypeHeadingBox.Text = csvConfig.EntityTypeHeading
            AbnHeadingBox.Text = csvConfig.ABNHeading
            AcnHeadingBox.Text = csvConfig.ACNHeading
            DobHeadingBox.Text = csvConfig.DOBHeading
            If ShowDialog() <> True Then Return Nothing
            Dim edited = ReadConfig()
            ' The fresh config takes the Id of the one being edited, so it replaces that source
            ' rather than adding another.
            edited.Id = config.Id
            Return edited
        End Function

        Private Function ReadConfig() As CSVConfig
            Return New CSVConfig(NameBox.Text, PathBox.Text) With {
                .NameHeading = NameHeadingBox.Text,
                .EntityTypeHeading = EntityTypeHeadingBox.Text,
                .ABNHeading = AbnHeadingBox.Text,
                .ACNHeading = AcnHeadingBox.Text,
                .DOBHeading = DobHeadingBox.Text}
        End Function

        Private Sub BrowseClick(sender As Object, e As RoutedEventArgs)
            ' The CSV filter is listed first, so the dialog starts with it. The path changes only
            ' when the user picks a file.
            Dim dialog As New OpenFileDialog With {.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"}
            If dialog.ShowDialog(Me) = True Then PathBox.Text = dialog.FileName
        End Sub

        Private Sub TestClick(sender As Object, e As RoutedEventArgs)
            ' True also reads the entities of the first group, not only the groups.
            DataSourceTest.Run(Me, _getDataSource, ReadConfig(), True)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            If DataSourceTest.NameGiven(Me, NameBox.Text) Then DialogResult = True
        End Sub
    End Class
End Namespace
