Imports System.Runtime.Serialization
Imports FuseChartsEngine.Models.Entities

Namespace Models.DataSource
    ''' <summary>
    ''' Holds a base address, client credentials and type-code mappings for a source reached by URI.
    ''' </summary>
    <DataContract()>
    Public Class GreatSoftConfig
        Inherits DataSourceConfig

        ''' <summary>
        ''' These private fields are not DataMembers, so they are lost on deserialisation. Of these
        ''' values, only BaseUri carries the server value through serialisation.
        ''' </summary>
        Private dataSourceName As String
        Private server As String
        Private queryType As Object
        ''' <summary>
        ''' Maps each EntityType to its short type codes, for example Trust to "TR". As a
        ''' DataMember, edited mappings are saved with the config.
        ''' </summary>
        <DataMember()>
        Public Property TypeMappings As Dictionary(Of EntityType, IList(Of String)) = New Dictionary(Of EntityType, IList(Of String)) From {
            {
                EntityType.Individual, New List(Of String) From {
                    "IN"
                }
            }, {
                EntityType.Company, New List(Of String) From {
                    "CO"
                }
            }, {
                EntityType.Partnership, New List(Of String) From {
                    "PS"
                }
            }, {
                EntityType.Trust, New List(Of String) From {
                    "TR"
                }
            }
        }
        <DataMember>
        Property BaseUri As String
        <DataMember>
        Property ClientId As String
        <DataMember>
        Property ClientSecret As String

        ''' <summary>
        ''' The server value becomes BaseUri. ClientId and ClientSecret get fixed initial values
        ''' here, and queryType is typed Object, so any value is accepted.
        ''' </summary>
        Sub New(dataSourceName As String, server As String, queryType As Object)
            MyBase.New(dataSourceName, DataSourceType.GreatSoft)
            Me.dataSourceName = dataSourceName
            Me.server = server
            Me.queryType = queryType
            BaseUri = server
            ClientId = "YOUR_CLIENT_ID"
            ClientSecret = "YOUR_CLIENT_SECRET"

        End Sub

    End Class
End Namespace
