Namespace Services.QuickStart

Public Interface ISplashWindow

    ''' <summary>
    ''' Show and Close form a pair; nothing in the interface reports whether the window is visible.
    ''' </summary>
    Sub Show()

    Sub Close()

End Interface

End Namespace
