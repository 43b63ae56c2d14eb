Imports FuseChartsEngine.Models.Resources

Namespace Services.Resources

Public Interface IResourcePackListEditor

    ''' <summary>
    ''' Returns nothing, so any changes can reach the caller only through the list object it
    ''' receives.
    ''' </summary>
    Sub EditList(list As ResourcesPackList)

End Interface

End Namespace
