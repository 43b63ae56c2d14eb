Imports System.IO
Imports System.Windows.Forms

Namespace Services.Logging
    Public Module LoggingHelper
        ''' <summary>
        ''' Appends an entry to the temp log (round-trip "O" timestamp, message, stack trace, blank
        ''' line), then always shows a message box; a failed log write is swallowed so the box still
        ''' appears.
        ''' </summary>
        Public Sub WriteExceptionToLog(ex As Exception)
            Try
                Using writer As StreamWriter = New StreamWriter(LogPath(), True)
                    writer.WriteLine($"[{Now.ToString("O")}]")
                    writer.WriteLine(ex.Message)
                    writer.WriteLine(ex.StackTrace)
                    writer.WriteLine("")
                End Using
            Catch ex2 As Exception
            End Try
            MsgBox($"FuseCharts experienced an error: {ex.Message}{vbCrLf}{vbCrLf}If this error persists, please contact MelneNia support.")
        End Sub

        ''' <summary>
        ''' GetTempPath ends with a separator, so plain concatenation gives a valid path;
        ''' TicketLodger attaches this same file.
        ''' </summary>
        Public Function LogPath() As String
            Return $"{System.IO.Path.GetTempPath()}FuseDocsException.log"
        End Function
    End Module

End Namespace
