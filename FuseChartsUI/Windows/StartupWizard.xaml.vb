' Shows an install step, then a first-action step. Install creates the target folder, copies the
' running program there and makes two shortcuts; whether or not that worked, the window then moves
' on to the action menu. Choosing an action stores it in SelectedAction and closes the window;
' ShowDialog resets it first, so closing without a choice leaves NotChosen.
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Runtime

Namespace Windows
    ''' <summary>
    ''' Installs the program for this user (a copy at the desired path, Desktop and Start menu
    ''' shortcuts), then offers the first action as the quick-start menu does.
    ''' </summary>
    Public Class StartupWizard
        Implements IStartupWizard

        Private ReadOnly _filesystemService As IFilesystemService
        Private ReadOnly _filesystemHelper As IFilesystemHelper
        Private ReadOnly _shortcutHelper As ICreateShortcuts

        Public Property SelectedAction As MenuAction Implements IStartupWizard.SelectedAction

        Public Sub New(assemblyHelper As IAssemblyHelper, productInfoProvider As IProductInfoProvider, filesystemService As IFilesystemService, filesystemHelper As IFilesystemHelper, shortcutHelper As ICreateShortcuts)
            InitializeComponent()
            _filesystemService = filesystemService
            _filesystemHelper = filesystemHelper
            _shortcutHelper = shortcutHelper
            Logo.Source = productInfoProvider.ProductLogo
            WelcomeText.Text = $"Welcome to {productInfoProvider.ProductName} {assemblyHelper.GetVersion()}"
            ' Only the folder of DesiredAppPath is shown, not the file name.
            InstallText.Text = $"{productInfoProvider.SimpleProductName} will be installed for you in {IO.Path.GetDirectoryName(filesystemService.DesiredAppPath)}, with shortcuts on the Desktop and in the Start menu."
            ' New from table is the preselected default action.
            Actions.SetDefault(MenuAction.NewFromTable)
            AddHandler Actions.ActionChosen, Sub(action As MenuAction)
                                                 SelectedAction = action
                                                 Close()
                                             End Sub
        End Sub

        Private Sub ShowWizard() Implements IStartupWizard.ShowDialog
            SelectedAction = MenuAction.NotChosen
            ShowDialog()
        End Sub

        Private Sub InstallClick(sender As Object, e As RoutedEventArgs)
            Try
                Dim desiredPath = _filesystemService.DesiredAppPath
                ' The folder must exist before the program is copied into it.
                _filesystemHelper.CreateDirectory(IO.Path.GetDirectoryName(desiredPath))
                _filesystemHelper.CopyFile(_filesystemService.CurrentApplicationPath, desiredPath)
                _shortcutHelper.CreateShortcut(ShortcutType.Desktop)
                _shortcutHelper.CreateShortcut(ShortcutType.StartMenu)
            Catch ex As Exception
                MessageBox.Show(Me, $"Could not install: {ex.Message}", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            ' Runs after success and failure alike, so a failed install does not keep the user
            ' from choosing an action.
            InstallStep.Visibility = Visibility.Collapsed
            FirstActionStep.Visibility = Visibility.Visible
        End Sub
    End Class
End Namespace
