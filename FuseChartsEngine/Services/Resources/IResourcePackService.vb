Imports FuseChartsEngine.Models.Resources

Namespace Services.Resources

''' <summary>
''' Packs move between disk and memory through GetPack and SavePack, both of which take a file path
''' or name. GetTemporaryResourcePath works on a single FileResource rather than on a whole pack.
''' </summary>
Public Interface IResourcePackService

    ''' <summary>
    ''' Loads from filePath; CreatePack takes a pack name and a file name, while GetDefaultPack
    ''' needs no path at all.
    ''' </summary>
    Function GetPack(filePath As String) As ResourcePack

    ''' <summary>
    ''' Creates a new pack with the specified name.
    ''' </summary>
    Function CreatePack(packName As String, fileName As String) As ResourcePack


    ''' <summary>
    ''' Save a resource pack to disk.
    ''' </summary>
    Sub SavePack(pack As ResourcePack, filename As String)

    ''' <summary>
    ''' Gets the on-disk filename of a single resource. The resource should
    ''' be deleted by the caller.
    ''' </summary>
    Function GetTemporaryResourcePath(resource As FileResource) As String

    ''' <summary>
    ''' Returns the pack that will be loaded by default when nothing else is available.
    ''' </summary>
    Function GetDefaultPack() As ResourcePack

    ''' <summary>
    ''' Signals that the resources in the pack have been changed.
    ''' </summary>
    Event PackChanged(resourcePack As ResourcePack)

End Interface

End Namespace
