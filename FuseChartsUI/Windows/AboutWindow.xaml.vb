' Shows the product's logo, names and version in a modal dialog. The constructor fills each field
' once from the product info provider and the assembly helper, and IAboutWindow's ShowDialog is
' mapped onto the window's own.
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Runtime

Namespace Windows
    ''' <summary>
    ''' Logo, product name and version.
    ''' </summary>
    Public Class AboutWindow
        Implements IAboutWindow

        Public Sub New(assemblyHelper As IAssemblyHelper, productInfoProvider As IProductInfoProvider, endpointResolver As IEndpointResolver)
            InitializeComponent()
            Title = $"About {productInfoProvider.SimpleProductName}"
            Logo.Source = productInfoProvider.ProductLogo
            ProductText.Text = productInfoProvider.ProductName
            VersionText.Text = $"Version {assemblyHelper.GetVersion()}"
        End Sub

        ''' <summary>
        ''' Private, so callers reach it only through IAboutWindow; it blocks until the window
        ''' closes.
        ''' </summary>
        Private Sub ShowAbout() Implements IAboutWindow.ShowDialog
            ShowDialog()
        End Sub
    End Class
End Namespace
