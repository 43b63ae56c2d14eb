Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities

Namespace Services.DataSources

Public Interface IDataSource

    ''' <summary>
    ''' Takes a Group of the kind GetGroups returns, so groups are listed first and one of them is
    ''' then passed in to fetch its entities.
    ''' </summary>
    Function GetEntities(group As Group, pack As FuseChartsPack) As EntityList

    Function GetGroups() As IList(Of Group)

End Interface

End Namespace
