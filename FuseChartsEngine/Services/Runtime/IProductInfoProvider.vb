Imports System.Windows.Media.Imaging

Namespace Services.Runtime

Public Interface IProductInfoProvider

    ReadOnly Property ProductName As String

    ''' <summary>
    ''' A WPF BitmapImage, so it can be used directly as the source of a WPF Image.
    ''' </summary>
    ReadOnly Property ProductLogo As BitmapImage

    ''' <summary>
    ''' SimpleProductName is kept apart from ProductName, and SimpleCompanyName has no fuller
    ''' counterpart.
    ''' </summary>
    ReadOnly Property SimpleProductName As String

    ReadOnly Property SimpleCompanyName As String

    ''' <summary>
    ''' Two extensions are exposed, one for product files and one for resource files.
    ''' </summary>
    ReadOnly Property ProductFileExtension As String

    ReadOnly Property ProductResourceExtension As String

End Interface

End Namespace
