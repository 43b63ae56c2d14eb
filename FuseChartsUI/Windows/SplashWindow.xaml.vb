Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Runtime

Namespace Windows
    ''' <summary>
    ''' Shown while the program starts: logo, product name and version.
    ''' </summary>
    Public Class SplashWindow
        Implements ISplashWindow

        Public Sub New(assemblyHelper As IAssemblyHelper, productInfoProvider As IProductInfoProvider)
            InitializeComponent()
            Logo.Source = productInfoProvider.ProductLogo
            ProductText.Text = productInfoProvider.ProductName
            VersionText.Text = $"Version {assemblyHelper.GetVersion()}"
        End Sub

        Private Sub ShowSplash() Implements ISplashWindow.Show
            Show()
        End Sub

        ''' <summary>
        ''' A window that is already closed can't be closed again, so only an open splash is closed.
        ''' </summary>
        Private Sub CloseSplash() Implements ISplashWindow.Close
            If IsVisible Then Close()
        End Sub
    End Class
End Namespace
