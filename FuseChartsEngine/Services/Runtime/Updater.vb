' Checks a remote version file against the running program's version and can download an update
' over an executable path. UpdaterModel is the JSON shape of that file, and ProductInfoProvider
' and AssemblyHelper supply the product name and the entry assembly version. Updater combines
' them: CheckForUpdate fetches the model and flags it, and PerformUpdate takes that model's
' download address.
Imports System.Net
Imports FuseChartsEngine.Services.Internet
Imports Newtonsoft.Json
Imports RestSharp

Namespace Services.Runtime

''' <summary>
''' Property names follow the JSON fields read by Json.NET; CheckForUpdate sets IsNew to True when
''' the served version is higher.
''' </summary>
Public Class UpdaterModel
    Public Property version As String
    Public Property download As String
    Public Property IsNew As Boolean
End Class
Public Class ProductInfoProvider
    Implements IProductInfoProvider

    Public ReadOnly Property SimpleProductName As String Implements IProductInfoProvider.SimpleProductName
        Get
            Return "FuseCharts"
        End Get
    End Property
    Public ReadOnly Property ProductName As String Implements IProductInfoProvider.ProductName
        Get
            Return "FuseCharts™"
        End Get
    End Property
    Public ReadOnly Property SimpleCompanyName As String Implements IProductInfoProvider.SimpleCompanyName
        Get
            Return "MelneNia"
        End Get
    End Property
    Public ReadOnly Property ProductLogo As System.Windows.Media.Imaging.BitmapImage Implements IProductInfoProvider.ProductLogo
        Get
            ' A new BitmapImage is built on every read, from a relative pack URI into the
            ' FuseChartsUI assembly's resources.
            Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/FuseChartsUI;component/Resources/Branding/brand.png", UriKind.Relative))
        End Get
    End Property
    Public ReadOnly Property ProductResourceExtension As String Implements IProductInfoProvider.ProductResourceExtension
        Get
            Return "fcres"
        End Get
    End Property
    Public ReadOnly Property ProductFileExtension As String Implements IProductInfoProvider.ProductFileExtension
        Get
            Return "fch"
        End Get
    End Property
End Class

Public Class AssemblyHelper
    Implements IAssemblyHelper
    Public Function GetVersion() As Version Implements IAssemblyHelper.GetVersion
        Return Reflection.Assembly.GetEntryAssembly().GetName().Version
    End Function
End Class
Public Class Updater
    Implements IUpdater

    Private ReadOnly _assemblyHelper As IAssemblyHelper
    Private ReadOnly _productInfoProvider As IProductInfoProvider
    Private ReadOnly _endpointResolver As IEndpointResolver
    Private ReadOnly _restClientFactory As IRestClientFactory
    Public Sub New(assemblyHelper As IAssemblyHelper, productInfoProvider As IProductInfoProvider, endpointResolver As IEndpointResolver, restClientFactory As IRestClientFactory)
        _assemblyHelper = assemblyHelper
        _productInfoProvider = productInfoProvider
        _endpointResolver = endpointResolver
        _restClientFactory = restClientFactory
    End Sub

    Private Function IsVersionNewer(version As String) As Boolean
        Dim currentVersionParts As String() = _assemblyHelper.GetVersion().ToString.Split(".")
        Dim partIndex = 0
        Dim servedVersionParts As String() = version.Split(".")
        For Each part As String In servedVersionParts
            If Integer.Parse(currentVersionParts(partIndex)) < Integer.Parse(part) Then
                Return True
            ElseIf Integer.Parse(currentVersionParts(partIndex)) > Integer.Parse(part) Then
                Return False
            End If
            partIndex = partIndex + 1
        Next
        Return False
    End Function
    Public Function CheckForUpdate() As UpdaterModel Implements IUpdater.CheckForUpdate

        ' The same endpoint key is resolved here and in PerformUpdate, so the check and the
        ' download must share a server.
        Dim endpoint = _endpointResolver.ResolveHttpEndpoint("current_version_url", Nothing)
        Dim client = _restClientFactory.GetRestClient(endpoint.ToString())
        Dim request = New RestRequest()
        Dim response = client.Get(request)
        Dim updaterModel As UpdaterModel = Nothing
        If response.IsSuccessful Then
            updaterModel = JsonConvert.DeserializeObject(Of UpdaterModel)(response.Content)
            ' A body that deserialises to nothing, or that lacks a version, counts as an
            ' unreadable response and is thrown as an error.
            If updaterModel?.version IsNot Nothing Then
                If IsVersionNewer(updaterModel?.version) Then
                    updaterModel.IsNew = True
                End If

                ' IsVersionNewer leaves IsNew False when the served version is not higher, and the
                ' model is returned either way.
                Return updaterModel
            Else
                Throw New Exception($"Did not understand the response from the {_productInfoProvider.SimpleProductName} update server.")
            End If
        Else
            Throw New Exception($"Could not communicate with the {_productInfoProvider.SimpleProductName} update server.")
        End If

    End Function

    Public Sub PerformUpdate(updateModel As UpdaterModel, parentExePath As String) Implements IUpdater.PerformUpdate
        Dim endpoint = _endpointResolver.ResolveHttpEndpoint("current_version_url", Nothing)
        ' Only scheme, host and port are compared, ignoring case. A download on any path of the
        ' update server passes, while one on another host throws before anything is fetched.
        If Uri.Compare(endpoint, New Uri(updateModel.download), UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Throw New Exception($"The download is not on the {_productInfoProvider.SimpleProductName} update server.")
        End If
        Dim client As RestClient = New RestClient(updateModel.download)
        client.Proxy = New WebProxy()
        Dim request As RestRequest = New RestRequest()
        Dim response = client.Execute(request)
        If Not response.IsSuccessful Then
            Throw New Exception($"Could not download the update from the {_productInfoProvider.SimpleProductName} update server.")
        End If
        ' The whole response is held in memory, then written over the file at parentExePath in one
        ' call.
        System.IO.File.WriteAllBytes(parentExePath, response.RawBytes)
    End Sub
End Class
End Namespace
