Namespace Services.QuickStart

''' <summary>
''' Unlike the other windows here, this interface has no ShowDialog, so a modal caller gets its
''' answer only from GetWindowResult.
''' </summary>
Public Interface ITextWindow

    ''' <summary>
    ''' Launches the window without blocking.
    ''' </summary>
    Sub Show()

    ''' <summary>
    ''' Stops showing the window.
    ''' </summary>
    Sub Close()

    ''' <summary>
    ''' Returns the state of the OK button click. This should be used by modal
    ''' dialogs.
    ''' </summary>
    Function GetWindowResult() As Boolean

End Interface

End Namespace
