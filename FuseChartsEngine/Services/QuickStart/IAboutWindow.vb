Namespace Services.QuickStart

Public Interface IAboutWindow

    ''' <summary>
    ''' Returns nothing, so the dialog gives no result back to its caller.
    ''' </summary>
    Sub ShowDialog()

End Interface

End Namespace
