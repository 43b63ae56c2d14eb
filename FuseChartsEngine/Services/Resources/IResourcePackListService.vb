Imports FuseChartsEngine.Models.Resources

Namespace Services.Resources

Public Interface IResourcePackListService

    Function GetResourcesPackList() As ResourcesPackList

    ''' <summary>
    ''' Pairs with GetResourcesPackList; both work on a whole ResourcesPackList rather than on
    ''' single packs.
    ''' </summary>
    Sub SaveResourcesPackList(list As ResourcesPackList)

End Interface

End Namespace
