Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Runtime

Namespace Windows
    ''' <summary>
    ''' The start menu: a button for each action, the suggested one as the default button.
    ''' </summary>
    Public Class QuickStartWindow
        Implements IQuickStartWindow

        ''' <summary>
        ''' Set before the window shows, it is the suggested action; after it closes, the one
        ''' chosen, or NotChosen.
        ''' </summary>
        Public Property SelectedAction As MenuAction Implements IQuickStartWindow.SelectedAction

        Public Sub New(assemblyHelper As IAssemblyHelper, productInfoProvider As IProductInfoProvider, selectedAction As MenuAction)
            InitializeComponent()
            Me.SelectedAction = selectedAction
            Title = productInfoProvider.SimpleProductName
            Logo.Source = productInfoProvider.ProductLogo
            ProductText.Text = productInfoProvider.ProductName
            VersionText.Text = $"Version {assemblyHelper.GetVersion()}"
            AddHandler Actions.ActionChosen, Sub(action As MenuAction)
                                                 Me.SelectedAction = action
                                                 Close()
                                             End Sub
        End Sub

        Private Sub ShowMenu() Implements IQuickStartWindow.ShowDialog
            Actions.SetDefault(SelectedAction)
            SelectedAction = MenuAction.NotChosen
            ShowDialog()
        End Sub
    End Class
End Namespace
