' Collects attachment paths in an observable list bound to the list box and, on Send, passes them
' with the form fields to a new TicketLodger. A True result closes the window after a
' confirmation; a False result or any exception shows a message and leaves the window open with
' everything still filled in, so the user can try again.
Imports System.Collections.ObjectModel
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Ticketing
Imports Microsoft.Win32

Namespace Windows
    ''' <summary>
    ''' Lodges a support ticket (title, details, contact, priority and attachments) with the
    ''' support desk and tells the user whether it went through.
    ''' </summary>
    Public Class SupportTicketWindow
        Private ReadOnly _endpointResolver As IEndpointResolver
        Private ReadOnly _assemblyHelper As IAssemblyHelper
        Private ReadOnly _attachments As New ObservableCollection(Of String)

        Public Sub New(endpointResolver As IEndpointResolver, assemblyHelper As IAssemblyHelper)
            InitializeComponent()
            _endpointResolver = endpointResolver
            _assemblyHelper = assemblyHelper
            AttachmentList.ItemsSource = _attachments
        End Sub

        Private Sub AddAttachmentClick(sender As Object, e As RoutedEventArgs)
            Dim dialog As New OpenFileDialog With {.Multiselect = True}
            If dialog.ShowDialog(Me) <> True Then Return
            ' Paths are added as chosen, so picking the same file twice lists it twice.
            For Each file In dialog.FileNames
                _attachments.Add(file)
            Next
        End Sub

        Private Sub RemoveAttachmentClick(sender As Object, e As RoutedEventArgs)
            ' Remove drops the first entry equal to the selected path.
            If AttachmentList.SelectedItem IsNot Nothing Then _attachments.Remove(CStr(AttachmentList.SelectedItem))
        End Sub

        Private Sub SendClick(sender As Object, e As RoutedEventArgs)
            Try
                Dim lodger As New TicketLodger(_endpointResolver, _assemblyHelper)
                ' Priority is the list position plus one: the first item gives 1, and no selection
                ' (index -1) gives 0.
                If lodger.LodgeTicket(TitleBox.Text, DetailsBox.Text, NameBox.Text, EmailBox.Text, PriorityBox.SelectedIndex + 1, _attachments.ToList()) Then
                    MessageBox.Show(Me, "Your support ticket has been lodged.", Title)
                    Close()
                Else
                    MessageBox.Show(Me, "Your support ticket could not be lodged. Please try again.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show(Me, $"Your support ticket could not be lodged: {ex.Message}", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub
    End Class
End Namespace
