' Fills the Document control's flow document either with plain text or with RTF loaded from an
' application resource, and records whether Accept was clicked. Both buttons close the window;
' only Accept sets _accepted first. GetWindowResult lets the caller show the window non-modally
' and still wait for the answer.
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports FuseChartsEngine.Services.QuickStart

Namespace Windows
    ''' <summary>
    ''' Shows a document (the RTF at a pack URI, or plain text) with Accept and Decline.
    ''' </summary>
    Public Class TextWindow
        Implements ITextWindow

        Public Enum ButtonAction
            None
        End Enum

        ''' <summary>
        ''' Stays False when the window closes through Decline or in any other way.
        ''' </summary>
        Private _accepted As Boolean

        Public Sub New(title As String, text As String, uri As Uri, buttonAction As ButtonAction)
            InitializeComponent()
            Me.Title = title
            ' Covers the whole document, so the text or RTF replaces everything in it.
            Dim content = New TextRange(Document.Document.ContentStart, Document.Document.ContentEnd)
            If uri Is Nothing Then
                content.Text = text
            Else
                ' The stream is disposed once the RTF has been loaded.
                Using stream = Application.GetResourceStream(uri).Stream
                    content.Load(stream, DataFormats.Rtf)
                End Using
            End If
        End Sub

        Private Sub ShowText() Implements ITextWindow.Show
            Show()
        End Sub

        Private Sub CloseText() Implements ITextWindow.Close
            Close()
        End Sub

        ''' <summary>
        ''' Waits, keeping the window responsive, until it has closed; True when Accept was
        ''' clicked.
        ''' </summary>
        Public Function GetWindowResult() As Boolean Implements ITextWindow.GetWindowResult
            ' A window that is not visible is not waited for; the current value is returned at
            ' once.
            If IsVisible Then
                Dim frame As New DispatcherFrame()
                AddHandler Closed, Sub() frame.Continue = False
                ' Runs a nested message loop that keeps pumping events until the Closed handler
                ' ends the frame.
                Dispatcher.PushFrame(frame)
            End If
            Return _accepted
        End Function

        Private Sub AcceptClick(sender As Object, e As RoutedEventArgs)
            _accepted = True
            Close()
        End Sub

        Private Sub DeclineClick(sender As Object, e As RoutedEventArgs)
            Close()
        End Sub
    End Class
End Namespace
