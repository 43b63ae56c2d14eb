Namespace Services.QuickStart

Public Interface IStartupWizard
    Sub ShowDialog()
    ''' <summary>
    ''' Uses the MenuAction enum declared beside IQuickStartWindow; it is read after ShowDialog,
    ''' which returns nothing.
    ''' </summary>
    Property SelectedAction() As MenuAction
End Interface

End Namespace
