Namespace Services.IO

Public Interface IFilesystemService
    ''' <summary>
    ''' Initialise is a separate call, so the path properties below may rely on it having run first.
    ''' </summary>
    Sub Initialise()
    ReadOnly Property AppDataPath As String
    ReadOnly Property AppLaunchPath As String
    ReadOnly Property CompanyDataPath As String
    ReadOnly Property CurrentApplicationPath As String
    ReadOnly Property DesktopPath As String
    ReadOnly Property DesiredAppPath As String
    ReadOnly Property SessionTemporaryFolder As String
    ReadOnly Property StartMenuPath As String
    ReadOnly Property AppName(Optional extension As Boolean = False) As String
    ''' <summary>
    ''' These two are the non-roaming counterparts of AppDataPath and CompanyDataPath.
    ''' </summary>
    ReadOnly Property NonRoamingAppDataPath As String
    ReadOnly Property NonroamingCompanyDataPath As String

    ''' <summary>
    ''' Takes only an extension, so the file name itself is chosen by the implementation;
    ''' SessionTemporaryFolder is exposed separately as a per-session folder.
    ''' </summary>
    Function GetTemporaryPath(extension As String) As String
End Interface
End Namespace
