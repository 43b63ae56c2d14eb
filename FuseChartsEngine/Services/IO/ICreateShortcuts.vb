Namespace Services.IO

Public Interface ICreateShortcuts
    ''' <summary>
    ''' The ShortcutType below chooses Desktop or StartMenu as the place for the shortcut.
    ''' </summary>
    Sub CreateShortcut(ByVal type As ShortcutType)
End Interface

Public Enum ShortcutType
    Desktop
    StartMenu
End Enum
End Namespace
