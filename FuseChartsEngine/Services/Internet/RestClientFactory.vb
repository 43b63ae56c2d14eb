Imports FuseChartsEngine.Models
Imports RestSharp
Imports System.Net

Namespace Services.Internet
    Public Class RestClientFactory
        Implements IRestClientFactory

        ''' <summary>
        ''' Return a new instance of <see cref="IRestClient"/>, initialised with the Base URL.
        ''' </summary>
        ''' <returns><see cref="IRestClient"/></returns>
        Public Function GetRestClient(ByVal baseUrl As String) As IRestClient Implements IRestClientFactory.GetRestClient

            ' A new client is created on every call, so callers share no client state.
            Dim client = New RestClient(baseUrl)
            ' An empty WebProxy has no address. Requests therefore go directly to the host instead
            ' of through the system default proxy.
            client.Proxy = New WebProxy
            Return client

        End Function
    End Class

End Namespace
