Imports System.Data.Odbc
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Services.DataSources
    ''' <summary>
    ''' Creates data sources and gives each one only the services it needs: Aps, which is
    ''' ODBC-based, gets the connection provider, and the others get only the entity service.
    ''' </summary>
    Public Class DataSourceFactory
        Private ReadOnly _odbcConnectionProvider As IOdbcConnectionProvider
        Private ReadOnly _entityService As IEntityService

        Public Sub New(odbcConnectionProvider As IOdbcConnectionProvider, entityService As IEntityService)
            _odbcConnectionProvider = odbcConnectionProvider
            _entityService = entityService
        End Sub

        ''' <summary>
        ''' Each branch casts the config to the subclass its Type names, so a config whose Type and
        ''' runtime class disagree throws InvalidCastException; any other Type value throws
        ''' NotImplementedException.
        ''' </summary>
        Public Function GetDataSource(config As DataSourceConfig) As IDataSource
            Select Case config.Type
                Case DataSourceType.Aps
                    Return New ApsDataSource(DirectCast(config, ApsConfig), _odbcConnectionProvider, _entityService)

                Case DataSourceType.GreatSoft
                    Return New GreatSoftDataSource(DirectCast(config, GreatSoftConfig), _entityService)

                Case DataSourceType.CSV
                    Return New CSVDataSource(DirectCast(config, CSVConfig), _entityService)

                Case Else
                    Throw New NotImplementedException($"Unrecognised data source type ${config.Type}")
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Reads groups and entities over ODBC using SQL text stored in ApsConfig; QueryType selects
    ''' the debtor queries, and any other value selects the family-group ones.
    ''' </summary>
    Public Class ApsDataSource
        Implements IDataSource

        Private ReadOnly _odbcConnectionProvider As IOdbcConnectionProvider
        Private ReadOnly _entityService As IEntityService

        Public Sub New(apsConfig As ApsConfig, odbcConnectionProvider As IOdbcConnectionProvider, entityService As IEntityService)
            _odbcConnectionProvider = odbcConnectionProvider
            _entityService = entityService
            Name = apsConfig.Name
            Id = apsConfig.Id
            Config = apsConfig
        End Sub

        Public ReadOnly Property Type As DataSourceType = DataSourceType.Aps

        Public ReadOnly Property Id As String

        Public ReadOnly Property Name As String

        Public ReadOnly Property Config As ApsConfig

        ''' <summary>
        ''' Builds a fresh EntityList for the pack on a connection that the Using block closes; each
        ''' row becomes one entity, named from column 1 and typed from column 2.
        ''' </summary>
        Public Function GetEntities(targetGroup As Group, pack As FuseChartsPack) As EntityList Implements IDataSource.GetEntities
            Dim entities = _entityService.CreateNewEntityList(pack)

            Using conn = _odbcConnectionProvider.GetConnection(Config.ConnectionString)
                Dim query = Config.GetEntitiesByDebtorQuery

                If Config.QueryType <> ApsQueryType.Debtor Then query = Config.GetEntitiesByFamilyGroupQuery

                Using cmd = New OdbcCommand(query, conn)
                    ' OdbcCommand binds parameters by position, so the query needs a single
                    ' placeholder for the group id; Id is text and CInt throws unless it is
                    ' numeric, so "42" works and "A42" does not.
                    cmd.Parameters.AddWithValue("@p1", CInt(targetGroup.Id))
                    Using dr = cmd.ExecuteReader()
                        While dr.Read
                            Dim entityName = dr.GetString(1)
                            Dim typeDescription = dr.GetString(2)
                            Dim mappedType = EntityType.Company

                            ' TypeMappings is scanned in enumeration order, and the first key with
                            ' any pattern matching under VB Like wins; for example, typeDescription
                            ' "TRUST01" with the pattern "TRUST*" maps to that key, and no match
                            ' leaves Company.
                            For Each typeMap In Config.TypeMappings
                                If typeMap.Value.Any(Function(mappingText) typeDescription Like mappingText) Then
                                    mappedType = typeMap.Key
                                    Exit For
                                End If
                            Next

                            ' The entity service creates the entity inside the target list, and
                            ' the name is set on the entity it returns.
                            _entityService.AddEntity(mappedType, entities).Name = entityName
                        End While
                    End Using
                End Using
            End Using

            Return entities
        End Function

        ''' <summary>
        ''' Runs the group query without parameters, reading column 0 as the id and column 1 as the
        ''' name; the id stays as text until GetEntities converts it.
        ''' </summary>
        Public Function GetGroups() As IList(Of Group) Implements IDataSource.GetGroups
            Dim groups = New LinkedList(Of Group)

            Using conn = _odbcConnectionProvider.GetConnection(Config.ConnectionString)
                Dim query = Config.GetGroupsByDebtorQuery

                If Config.QueryType <> ApsQueryType.Debtor Then query = Config.GetGroupsByFamilyGroupQuery

                Using cmd = New OdbcCommand(query, conn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read
                            Dim newGroup = New Group()
                            newGroup.Id = dr.GetString(0)
                            newGroup.Name = dr.GetString(1)
                            groups.AddLast(newGroup)
                        End While
                    End Using
                End Using
            End Using

            ' The LinkedList is copied to a List so callers get index access, which
            ' DataSourceManager uses for groups(0).
            Return groups.ToList
        End Function
    End Class

    ''' <summary>
    ''' Drives the interactive import: choose a data source, choose a group, load its entities, let
    ''' the user keep a subset, then normalise the pack; windows and data sources come from injected
    ''' delegates.
    ''' </summary>
    Public Class DataSourceManager
        Implements IDataSourceManager

        Private ReadOnly _dataSourceSelectWindowFactory As Func(Of IDataSourceSelectWindow)
        Private ReadOnly _dataSourceFactory As Func(Of FuseChartsEngine.Models.DataSource.DataSourceConfig, IDataSource)
        Private ReadOnly _groupSelectorWindowFactory As Func(Of IGroupSelectorWindow)
        Private ReadOnly _entityMultiSelectorWindowFactory As Func(Of IEntityMultiSelectorWindow)
        Private ReadOnly _entityService As FuseChartsEngine.Services.Entities.IEntityService

        Public Sub New(dataSourceSelectWindowFactory As Func(Of IDataSourceSelectWindow), createDataSource As Func(Of FuseChartsEngine.Models.DataSource.DataSourceConfig, IDataSource), groupSelectorWindowFactory As Func(Of IGroupSelectorWindow), entityMultiSelectorWindowFactory As Func(Of IEntityMultiSelectorWindow), entityService As FuseChartsEngine.Services.Entities.IEntityService)
            _dataSourceSelectWindowFactory = dataSourceSelectWindowFactory
            _dataSourceFactory = createDataSource
            _groupSelectorWindowFactory = groupSelectorWindowFactory
            _entityMultiSelectorWindowFactory = entityMultiSelectorWindowFactory
            _entityService = entityService
        End Sub

        Public Function GetEntities(pack As FuseChartsPack) As Boolean Implements IDataSourceManager.GetEntities
            Dim dataSourceSelector = _dataSourceSelectWindowFactory.Invoke()
            ' Nothing from the dialog means no choice was made, and every later step is skipped.
            Dim selectedDataSourceConfig = dataSourceSelector.ShowDialog()

            If Not selectedDataSourceConfig Is Nothing Then
                Dim selectedDataSource = _dataSourceFactory.Invoke(selectedDataSourceConfig)

                If Not selectedDataSource Is Nothing Then
                    Dim groups = selectedDataSource.GetGroups()
                    Dim selectedGroup As Group = Nothing

                    ' A single group is taken without showing the selector; zero or several groups
                    ' open it, so an empty list still reaches the dialog.
                    If groups.Count = 1 Then
                        selectedGroup = groups(0)
                    Else
                        selectedGroup = _groupSelectorWindowFactory.Invoke().ShowDialog(groups)
                    End If

                    If Not selectedGroup Is Nothing Then
                        pack.GroupName = selectedGroup.Name
                        Dim entityList = selectedDataSource.GetEntities(selectedGroup, pack)

                        ' The multi-selector's result replaces any earlier list outright, even
                        ' when it is Nothing, and entity normalisation then runs on the pack as it
                        ' now stands.
                        Dim selectedEntities = _entityMultiSelectorWindowFactory.Invoke().ShowDialog(entityList, _entityService, pack)
                        pack.EntityList = selectedEntities
                        _entityService.NormalisePack(pack)
                    End If
                End If
            End If

            ' The result only checks pack.EntityList, so a pack that already held a list returns
            ' True even when the user cancels the first dialog.
            Return Not pack?.EntityList Is Nothing
        End Function
    End Class

    Public Class OdbcConnectionProvider
        Implements IOdbcConnectionProvider

        ''' <summary>
        ''' Returns a connection that is already open; the caller owns it and must dispose it, as
        ''' the Using blocks in ApsDataSource do.
        ''' </summary>
        Public Function GetConnection(connectionString As String) As OdbcConnection Implements IOdbcConnectionProvider.GetConnection
            Dim conn = New OdbcConnection(connectionString)
            conn.Open()
            Return conn
        End Function
    End Class
End Namespace
