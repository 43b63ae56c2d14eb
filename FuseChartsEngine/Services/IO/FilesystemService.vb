Imports System.IO
Imports System.Diagnostics
Imports System.Reflection
Imports FuseChartsEngine.Services.Runtime

Namespace Services.IO
''' <summary>
''' Builds the application's folder and file paths from the user's special folders plus the company
''' and product names. Initialise creates those folders at start-up.
''' </summary>
Public Class FilesystemService
    Implements IFilesystemService
    Private ReadOnly _productInfoProvider As IProductInfoProvider

    Public Sub New(productInfoProvider As IProductInfoProvider)
        _productInfoProvider = productInfoProvider
    End Sub

    ''' <summary>
    ''' Creates each folder only if it is missing. Company folders come before the product folders
    ''' nested in them, although CreateDirectory would make the parents anyway. This should run
    ''' before anything writes to these paths.
    ''' </summary>
    Public Sub Initialise() Implements IFilesystemService.Initialise
        If Not Directory.Exists(CompanyDataPath) Then
            Directory.CreateDirectory(CompanyDataPath)
        End If

        If Not Directory.Exists(NonroamingCompanyDataPath) Then
            Directory.CreateDirectory(NonroamingCompanyDataPath)
        End If

        If Not Directory.Exists(AppDataPath) Then
            Directory.CreateDirectory(AppDataPath)
        End If

        If Not Directory.Exists(NonRoamingAppDataPath) Then
            Directory.CreateDirectory(NonRoamingAppDataPath)
        End If

        If Not Directory.Exists(SessionTemporaryFolder) Then
            Directory.CreateDirectory(SessionTemporaryFolder)
        End If
    End Sub

    Public ReadOnly Property NonroamingCompanyDataPath As String Implements IFilesystemService.NonroamingCompanyDataPath
        Get
            Return $"{Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)}\{_productInfoProvider.SimpleCompanyName}"
        End Get
    End Property

    Public ReadOnly Property CompanyDataPath As String Implements IFilesystemService.CompanyDataPath
        Get
            Return $"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}\{_productInfoProvider.SimpleCompanyName}"
        End Get
    End Property

    Public Function GetTemporaryPath(extension As String) As String Implements IFilesystemService.GetTemporaryPath

        ' The name is the hash code of a new GUID string in hex, so at most eight hex digits plus
        ' the extension, e.g. "1f3a9c0b.png". The extension is passed without its dot.
        Dim filename = $"{Guid.NewGuid.ToString().GetHashCode().ToString("x")}.{extension}"
        Return $"{SessionTemporaryFolder}\{filename}"
    End Function

    Public ReadOnly Property SessionTemporaryFolder As String Implements IFilesystemService.SessionTemporaryFolder
        Get
            Return $"{Path.GetTempPath}\{_productInfoProvider.SimpleProductName}"
        End Get
    End Property

    Public ReadOnly Property NonRoamingAppDataPath As String Implements IFilesystemService.NonRoamingAppDataPath
        Get
            Return $"{NonroamingCompanyDataPath}\{_productInfoProvider.SimpleProductName}"
        End Get
    End Property

    Public ReadOnly Property AppDataPath As String Implements IFilesystemService.AppDataPath
        Get
            Return $"{CompanyDataPath}\{_productInfoProvider.SimpleProductName}"
        End Get
    End Property

    Public ReadOnly Property CurrentApplicationPath As String Implements IFilesystemService.CurrentApplicationPath
        Get
            ' Full path of the running process's executable, which can differ from DesiredAppPath.
            Return Process.GetCurrentProcess.MainModule.FileName
        End Get
    End Property

    Public ReadOnly Property AppLaunchPath As String Implements IFilesystemService.AppLaunchPath
        Get
            Return Assembly.GetEntryAssembly.Location
        End Get
    End Property

    Public ReadOnly Property AppName(Optional extension As Boolean = False) As String Implements IFilesystemService.AppName
        Get
            ' With extension True this gives "AssemblyName.exe"; otherwise it gives the bare
            ' assembly name.
            Return $"{My.Application.Info.AssemblyName}{If(extension, ".exe", "")}"
        End Get
    End Property

    Public ReadOnly Property DesiredAppPath As String Implements IFilesystemService.DesiredAppPath
        Get
            ' Expected install location, LocalApplicationData\Company\Product\AssemblyName.exe.
            ' Shortcuts point here.
            Return $"{NonRoamingAppDataPath}\{AppName(True)}"
        End Get
    End Property

    Public ReadOnly Property DesktopPath As String Implements IFilesystemService.DesktopPath
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End Get
    End Property

    Public ReadOnly Property StartMenuPath As String Implements IFilesystemService.StartMenuPath
        Get
            ' A company-named subfolder of the start menu's Programs folder.
            Return $"{Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)}\Programs\{_productInfoProvider.SimpleCompanyName}"
        End Get
    End Property
End Class
End Namespace
