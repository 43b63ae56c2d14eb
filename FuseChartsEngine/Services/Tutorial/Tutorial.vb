' Opens the tutorial video address from the endpoint resolver in the system's default handler.
Imports FuseChartsEngine.Services.Internet

Namespace Services.Tutorial
Public Class Tutorial
    Implements ITutorial

    Private ReadOnly _endpointResolver As IEndpointResolver
    Public Sub New(endpointResolver As IEndpointResolver)
        _endpointResolver = endpointResolver
    End Sub

    Public Sub Run() Implements ITutorial.Run
        ' Any failure, whether in resolving the endpoint or in starting the process, is shown as a
        ' plain message box with the exception text.
        Try
            Dim url = _endpointResolver.ResolveHttpEndpoint("tutorial_video", Nothing)
            Process.Start(url.ToString())
        Catch ex As Exception
            ' avoid rendering a view; might not have a browser etc
            MsgBox($"Could not launch tutorial.{vbCrLf}{vbCrLf}{ex.Message}")
        End Try

    End Sub

End Class
End Namespace
