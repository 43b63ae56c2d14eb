Imports FuseChartsEngine.Models.Entities

Namespace Models.DataSource
    ''' <summary>
    ''' Holds an ODBC-style SQL Server connection string, the query text used against it, and
    ''' mappings from client type descriptions to EntityType.
    ''' </summary>
    Public Class ApsConfig
        Inherits DataSourceConfig

        Public Sub New()
            'default constructor needed for serialisation
        End Sub

        ''' <summary>
        ''' Builds the connection string by putting server into the template. For example, server
        ''' "SRV01" yields "...Server=SRV01;...".
        ''' </summary>
        Public Sub New(name As String, server As String, queryType As ApsQueryType)
            MyBase.New(name, DataSourceType.Aps)
            Me.Server = server
            Me.QueryType = queryType
            ConnectionString = "Driver={SQL Server};Server={server};Database=aps_dsql;Uid=admin;Pwd=;".Replace("{server}", server)
        End Sub

        ''' <summary>
        ''' Uses connectionString exactly as given. With this overload Server stays Nothing.
        ''' </summary>
        Public Sub New(name As String, queryType As ApsQueryType, connectionString As String)
            MyBase.New(name, DataSourceType.Aps)
            Me.ConnectionString = connectionString
            Me.QueryType = queryType
        End Sub

        Public Property QueryType As ApsQueryType
        Public Property Server As String = Nothing
        Public Property ConnectionString As String = Nothing

        ''' <summary>
        ''' Selects clients whose own objInstId equals their cltDebtorID, or their cltFamilyGroup in
        ''' the next query. These are the clients heading a group; rows with a cltTerminationDate
        ''' are excluded. Each row returns the id and sort name.
        ''' </summary>
        Public Property GetGroupsByDebtorQuery As String = "SELECT  dbo.cdbClient.objInstId, dbo.cdbClient.cltSortName from cdbClient where objInstId=cltDebtorID and cltTerminationDate is null"
        Public Property GetGroupsByFamilyGroupQuery As String = "SELECT  dbo.cdbClient.objInstId, dbo.cdbClient.cltSortName from cdbClient where objInstId=cltFamilyGroup and cltTerminationDate is null"

        ''' <summary>
        ''' The "?" is an ODBC positional parameter marker, bound to one group id. The join adds the
        ''' client type's ctpDesc, and rows come back sorted by cltSortName.
        ''' </summary>
        Public Property GetEntitiesByDebtorQuery As String = "
                SELECT     cdbClient.objInstId, cdbClient.cltSortName, cdbClientType.ctpDesc, cdbClient.cltFirstName,  cdbClient.cltLastName
                FROM         cdbClient INNER JOIN cdbClientType ON cdbClient.cltType = cdbClientType.ctpID
                WHERE     (cdbClient.cltDebtorID = ?)
                ORDER BY cdbClient.cltSortName"
        Public Property GetEntitiesByFamilyGroupQuery As String = "
                SELECT     cdbClient.objInstId, cdbClient.cltSortName, cdbClientType.ctpDesc, cdbClient.cltFirstName,  cdbClient.cltLastName
                FROM         cdbClient INNER JOIN cdbClientType ON cdbClient.cltType = cdbClientType.ctpID
                WHERE     (cdbClient.cltFamilyGroup = ?)
                ORDER BY cdbClient.cltSortName"
        ''' <summary>
        ''' Several type descriptions can map to one EntityType. Entity types with no key here have
        ''' no descriptions. The dictionary initialiser would throw on a duplicate key when the
        ''' object is built.
        ''' </summary>
        Property TypeMappings As Dictionary(Of EntityType, IList(Of String)) = New Dictionary(Of EntityType, IList(Of String)) From {
            {
                EntityType.Individual, New List(Of String) From {
                    "Individual",
                    "Director",
                    "Employee",
                    "Sibling",
                    "Beneficiary",
                    "Partner",
                    "Shareholder",
                    "Spouse",
                    "Assosciate",
                    "Executor"
                }
            }, {
                EntityType.TrusteeCompany, New List(Of String) From {
                    "Trustee Company"
                }
            }, {
                EntityType.Trust, New List(Of String) From {
                    "*Trust"
                }
            }
        }

    End Class
End Namespace
