Imports FuseChartsEngine.Services.QuickStart

Namespace Controls
    ''' <summary>
    ''' A button for each quick-start action, shared by the quick-start menu and the start-up
    ''' wizard.
    ''' </summary>
    Public Class MenuActionPanel
        Public Event ActionChosen(action As MenuAction)

        ''' <summary>
        ''' Makes the button of this action the default one.
        ''' </summary>
        Public Sub SetDefault(action As MenuAction)
            For Each button In Buttons.Children.OfType(Of Button)()
                button.IsDefault = CType(button.Tag, MenuAction) = action
            Next
        End Sub

        Private Sub ActionClick(sender As Object, e As RoutedEventArgs)
            RaiseEvent ActionChosen(CType(DirectCast(sender, Button).Tag, MenuAction))
        End Sub
    End Class
End Namespace
