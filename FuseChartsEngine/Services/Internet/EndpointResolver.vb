Imports System.Net
Imports FuseChartsEngine.Services.Internet
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

Namespace Services.Internet
''' <summary>
''' Looks up service endpoints for one application id from a central JSON document. Each resolved
''' Uri is cached for five minutes.
''' </summary>
Public Class EndpointResolver
    Implements IEndpointResolver


    Private Shared ReadOnly ResolverUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("EndpointResolverUrl"), "https://licensing.example/endpoints")

    Private ReadOnly _appId As String

    ''' <summary>
    ''' Shared, so an entry cached by one instance serves every instance in the process.
    ''' </summary>
    Private Shared ReadOnly Cache As System.Runtime.Caching.MemoryCache = New System.Runtime.Caching.MemoryCache("EndpointCache")
    Private Shared ReadOnly CacheTtl As TimeSpan = New TimeSpan(0, 5, 0)

    Private ReadOnly _restClientFactory As IRestClientFactory

    Public Sub New(appId As String, restClientFactory As IRestClientFactory)
        _appId = appId
        _restClientFactory = restClientFactory

    End Sub

    ''' <summary>
    ''' Checks the cache first. On a miss it GETs the whole endpoint document, read as application
    ''' id mapped to endpoint ids, each holding either a URL string or an object keyed by subId.
    ''' Every failure, including the exceptions thrown inside the Try, is wrapped once more in a
    ''' ProviderException.
    ''' </summary>
    Public Function ResolveHttpEndpoint(id As String, Optional ByVal subId As String = Nothing) As Uri Implements IEndpointResolver.ResolveHttpEndpoint


        Dim result As Uri = Nothing
        ' The key is appId followed by "id|subId". For example, app "A", id "api" and no subId
        ' give "Aapi|".
        Dim cacheId = GetCacheId(_appId, $"{id}|{subId}")

        Try
            If Cache.Contains(cacheId) Then
                result = TryCast(Cache.Item(cacheId), Uri)
            End If
            If result Is Nothing Then


                Dim client = _restClientFactory.GetRestClient(ResolverUrl)
                Dim request = New RestRequest(ResolverUrl)
                Dim response As IRestResponse = client.Get(request)

                If response.IsSuccessful Then

                    Dim endpoints = JsonConvert.DeserializeObject(Of Dictionary(Of String, JObject))(response.Content)

                    If endpoints.ContainsKey(_appId) Then
                        If Not endpoints(_appId).Item(id) Is Nothing Then
                            If Not subId Is Nothing Then
                                result = endpoints(_appId).Item(id)(subId)
                            Else
                                result = New Uri(endpoints(_appId).Item(id))
                            End If
                        End If

                        If result Is Nothing Then
                            Throw New System.Configuration.Provider.ProviderException($"Did not find endpoint information for endpoint {_appId}:{id} {subId}")
                        End If
                    Else
                        Throw New System.Configuration.Provider.ProviderException($"Did not find endpoint information for application {_appId}")
                    End If
                Else
                    Throw New System.Configuration.Provider.ProviderException($"Error with HTTPS response: {response.ErrorMessage}")
                End If

                If Not result Is Nothing Then
                    ' The entry expires five minutes from now regardless of use. Add leaves any
                    ' existing entry under the same key untouched.
                    Cache.Add(cacheId, result, DateTimeOffset.Now.Add(CacheTtl))
                End If
            End If

        Catch ex As Exception

            Throw New System.Configuration.Provider.ProviderException($"Could not resolve endpoint {id}:{vbNewLine}{vbNewLine} {ex.Message}", ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs the same lookup, but any failure returns Nothing instead of throwing.
    ''' </summary>
    Public Function ResolveHttpEndpointNoThrow(id As String, Optional ByVal subId As String = Nothing) As Uri Implements IEndpointResolver.ResolveHttpEndpointNoThrow
        Try
            Return ResolveHttpEndpoint(id, subId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function GetCacheId(appId As String, endpointId As String)
        Return $"{appId}{endpointId}"
    End Function
End Class
End Namespace
