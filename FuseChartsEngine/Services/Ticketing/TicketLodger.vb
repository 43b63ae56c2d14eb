Imports System.Net
Imports System.IO
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.Logging
Imports FuseChartsEngine.Services.Runtime
Imports RestSharp
Imports RestSharp.Authenticators


Namespace Services.Ticketing
    Public Class TicketLodger


        ''' <summary>
        ''' The limit in bytes is 15 × 1024 × 1024.
        ''' </summary>
        Const _maxSize As Long = 15728640 '15mb
        Const _key As String = "YOUR_SUPPORT_API_KEY"
        Private Property _ticketUrl As Uri
        Private Property _endpointResolver As IEndpointResolver
        Private Property _assemblyHelper As IAssemblyHelper

        Public Sub New(endpointResolver As IEndpointResolver, assemblyHelper As IAssemblyHelper)
            _endpointResolver = endpointResolver
            _assemblyHelper = assemblyHelper
            ' The support base URL is resolved once, at construction, and reused for every ticket.
            _ticketUrl = _endpointResolver.ResolveHttpEndpoint("support", "base_url")
        End Sub

        ''' <summary>
        ''' Sums only files that exist and passes while the total is strictly below the limit; for
        ''' example, 10,000,000 + 6,000,000 = 16,000,000 bytes fails, and a Nothing list passes.
        ''' </summary>
        Public Function CheckTotalFileSize(files As List(Of String)) As Boolean
            If Not files Is Nothing Then
                Dim total As Long = 0

                For Each filePath As String In files
                    If File.Exists(filePath) Then
                        total += New FileInfo(filePath).Length
                    End If
                Next

                If total < _maxSize Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return True
        End Function

        Public Function LodgeTicket(title As String, details As String, name As String, email As String, priority As Integer, files As List(Of String)) As Boolean

            ' The log is added to the caller's own list, so it counts toward the size limit and
            ' that list stays changed after the call. With no list, no file is attached.
            Dim log = LogPath()
            files?.Add(log)

            ' Sets the protocol for the whole process, so every later ServicePointManager-based
            ' connection uses it, not only this request.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim factory = New RestClientFactory()
            Dim client As IRestClient = factory.GetRestClient($"{_ticketUrl}/api/v2/")
            ' Basic authentication sends the API key as the user name with "X" as the password.
            client.Authenticator = New HttpBasicAuthenticator(_key, "X")
            Dim request As RestRequest = New RestRequest("tickets", Method.POST)
            ' Multipart is forced, so the text fields go as form parts even when no file is
            ' attached.
            request.AlwaysMultipartFormData = True

            If Not files Is Nothing Then
                If CheckTotalFileSize(files) Then
                    For Each filePath As String In files
                        If File.Exists(filePath) Then
                            ' Each file is read fully into memory and sent under attachments[],
                            ' with its full path as the file name.
                            request.AddFile("attachments[]", File.ReadAllBytes(filePath), filePath)
                        End If
                    Next
                Else
                    MsgBox("Attachment size is too large. Please remove some attachments.",
                           MsgBoxStyle.Exclamation,
                           "Attachments too large."
                           )
                    ' Nothing is sent when the limit is exceeded: the user sees the warning and
                    ' the caller gets False.
                    Return False
                End If
            End If

            ' The header carries the current time and the assembly version, followed by the user's
            ' domain and name, then the caller's details.
            Dim enquiryDetails As String = $"<B>New Support Ticket {Now.ToString("yyyy-MM-dd HH:mm")}</B> - ({_assemblyHelper.GetVersion().ToString()})"
            enquiryDetails += $"<Br /><Br />{Environment.UserDomainName} - {Environment.UserName} - FuseCharts - "
            enquiryDetails += vbCrLf + details

            request.AddParameter("email", email, ParameterType.GetOrPost)
            request.AddParameter("status", "2", ParameterType.GetOrPost)
            request.AddParameter("priority", priority, ParameterType.GetOrPost)
            request.AddParameter("subject", $"{title} - from ""{name}""", ParameterType.GetOrPost)
            ' Each CRLF is given a "<BR />" so that line breaks survive when the description is
            ' shown as HTML.
            request.AddParameter("description",
                                 $"Client issue logged through App: {Now}{vbCrLf}{enquiryDetails}".Replace(vbCrLf,
                                              "<BR />" & vbCrLf),
                                 ParameterType.GetOrPost
                                 )

            Dim response As IRestResponse = client.Execute(request)

            ' Only the HTTP success flag is returned; the response body is not read.
            Return response.IsSuccessful
        End Function
    End Class
End Namespace
