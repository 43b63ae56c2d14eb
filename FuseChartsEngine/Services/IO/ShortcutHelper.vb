Imports System.IO
Namespace Services.IO
''' <summary>
''' Creates a Windows Script Host .lnk shortcut to the installed copy of the application.
''' </summary>
Public Class ShortcutHelper
    Implements ICreateShortcuts

    Private ReadOnly _filesystemService As IFilesystemService
    Private ReadOnly _filesystemHelper As IFilesystemHelper

    Public Sub New(filesystemService As IFilesystemService,
                   filesystemHelper As IFilesystemHelper)
        _filesystemService = filesystemService
        _filesystemHelper = filesystemHelper
    End Sub

    ''' <summary>
    ''' Only Desktop and StartMenu choose a folder, and that folder is created if missing. The
    ''' shortcut is named after the assembly without ".exe". It targets DesiredAppPath, not the
    ''' running executable, and saving replaces an existing shortcut of the same name.
    ''' </summary>
    Public Sub CreateShortcut(type As ShortcutType) Implements ICreateShortcuts.CreateShortcut
        Dim wshell As IWshRuntimeLibrary.WshShell = New IWshRuntimeLibrary.WshShell()

        Dim path = ""
        Select Case type
            Case ShortcutType.Desktop
                path = _filesystemService.DesktopPath
            Case ShortcutType.StartMenu
                path = _filesystemService.StartMenuPath
        End Select

        If Not _filesystemHelper.DirectoryExists(path) Then
            _filesystemHelper.CreateDirectory(path)
        End If

        Dim iShortcut As IWshRuntimeLibrary.IWshShortcut = wshell.CreateShortcut($"{path}\{_filesystemService.AppName(False)}.lnk")
        iShortcut.TargetPath = _filesystemService.DesiredAppPath
        iShortcut.Save()

    End Sub
End Class
End Namespace
