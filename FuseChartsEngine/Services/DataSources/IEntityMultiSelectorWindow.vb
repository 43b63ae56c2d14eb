Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Services.DataSources

Public Interface IEntityMultiSelectorWindow

    ''' <summary>
    ''' Receives the candidate EntityList together with an IEntityService and the pack, and returns
    ''' the selection as an EntityList, the same type it was given.
    ''' </summary>
    Function ShowDialog(entities As EntityList, entityService As IEntityService, pack As FuseChartsPack) As EntityList

End Interface

End Namespace
