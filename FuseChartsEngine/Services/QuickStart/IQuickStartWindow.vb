Namespace Services.QuickStart

Public Interface IQuickStartWindow
    Sub ShowDialog()
    ''' <summary>
    ''' ShowDialog returns nothing, so the user's choice is read from SelectedAction once the dialog
    ''' has closed.
    ''' </summary>
    Property SelectedAction() As MenuAction
End Interface

Public Enum MenuAction
    ''' <summary>
    ''' NotChosen is 0, the default, so an unset SelectedAction reads as NotChosen.
    ''' </summary>
    NotChosen
    NewFromTable
    NewFromPms
    OpenFile
    Samples
    Tutorial
    Quit
End Enum
End Namespace
