Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.DataSources
Imports WelsaNor

''' <summary>
''' Loads groups and client rows through the Greatsoft connector and turns each client row into
''' an entity of a mapped type, with a birthday or trust start date when the row supplies one.
''' </summary>
Public Class GreatSoftDataSource
    Implements IDataSource

#Region "Properties"
    Private ReadOnly _entityService As IEntityService
    Private _config As Models.DataSource.GreatSoftConfig
    ''' <summary>
    ''' Built once in the constructor and shared by both lookups.
    ''' </summary>
    Private _connector As WelsaNor.WelsaNor
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Copies the base URI, client ID and client secret into the connector's own config, then
    ''' creates the connector with a new RestClientFactory.
    ''' </summary>
    Public Sub New(config As Models.DataSource.GreatSoftConfig, entityService As IEntityService)
        _config = config
        _entityService = entityService
        Dim connectorConfig = New WelsaNor.GreatsoftConfig()
        connectorConfig.BaseUri = config.BaseUri
        connectorConfig.ClientId = config.ClientId
        connectorConfig.ClientSecret = config.ClientSecret
        _connector = New WelsaNor.WelsaNor(New WelsaNor.RestClientFactory(), connectorConfig)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Clients are filtered by GroupCode equal to the group's Id, so Ids returned by GetGroups
    ''' can be passed straight back here.
    ''' </summary>
    Public Function GetEntities(group As Group, pack As FuseChartsPack) As EntityList Implements IDataSource.GetEntities
        Dim entityList = _entityService.CreateNewEntityList(pack)
        Dim searchCriteria = New Dictionary(Of String, String)
        searchCriteria("GroupCode") = group.Id
        Dim clientEntities = _connector.LookupClients(searchCriteria, Nothing)
        For Each row In clientEntities
            ' A client keeps the Company type when no configured pattern matches its TypeCode.
            Dim clientEntityType = EntityType.Company
            Dim typeCode = row("TypeCode")
            ' Mappings are tried in the collection's order, and the first entity type with any
            ' pattern matching wins. Patterns use the VB Like operator, so "IND*" matches
            ' "INDIV", "?" matches one character and "#" matches one digit.
            For Each mapping In _config.TypeMappings
                Dim entityTypeFromConfig = mapping.Key
                Dim typeMappings = mapping.Value
                If typeMappings.Any(Function(mappingText) typeCode Like mappingText) Then
                    clientEntityType = entityTypeFromConfig
                    Exit For
                End If
            Next

            Dim newEntity = _entityService.AddEntity(clientEntityType, entityList)
            ' The display name comes from the ClientNameInitialsNS column.
            newEntity.Name = row("ClientNameInitialsNS")
            Select Case (clientEntityType)
                Case EntityType.Individual
                    ' CDate parses with the current culture. Text it cannot read raises
                    ' InvalidCastException, which is not caught here and ends the whole call.
                    If Not String.IsNullOrEmpty(row("ClientBirthDate")) Then
                        newEntity.GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime = CDate(row("ClientBirthDate"))
                    End If
                Case EntityType.Partnership
                    If Not String.IsNullOrEmpty(row("ClientPartnerName")) Then
                    End If
                Case EntityType.Trust
                    If Not String.IsNullOrEmpty(row("ClientDateOpen")) Then
                        ' A trust's start date is taken from the client's ClientDateOpen
                        ' column.
                        newEntity.GetProperty(Of DateProperty)(ExtraProperty.PropertyType.TrustStart).DateTime = CDate(row("ClientDateOpen"))
                    End If
            End Select

        Next

        Return entityList
    End Function

    ''' <summary>
    ''' Each row's GroupCode becomes the Id and GroupDescription becomes the Name, in the order
    ''' the connector returns them.
    ''' </summary>
    Public Function GetGroups() As IList(Of Group) Implements IDataSource.GetGroups
        Dim groups As New LinkedList(Of Group)
        Dim rows = _connector.LookupGroups(Nothing, Nothing)
        For Each row In rows
            Dim group As New Group
            group.Id = row("GroupCode")
            group.Name = row("GroupDescription")
            groups.AddLast(group)

        Next
        Return groups.ToList()
    End Function

#End Region

End Class
