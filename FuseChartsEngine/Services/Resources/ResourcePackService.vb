Imports System.IO
Imports System.Runtime.Caching
Imports System.Runtime.Serialization
Imports System.Xml
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Resources

Namespace Services.Resources
''' <summary>
''' Manages ResourcePack - persistence, pulling files for use in the rendered
''' chart, etc.
''' </summary>
''' <seealso cref="FuseChartsEngine.Services.Resources.IResourcePackService" />
Public Class ResourcePackService
    Implements IResourcePackService

    ''' <summary>
    ''' The directory path service
    ''' </summary>
    Private ReadOnly _filesystemService As IFilesystemService

    ''' <summary>
    ''' The ResourcesPack registry
    ''' </summary>
    Private ReadOnly _resourcesPackListService As IResourcePackListService

    ''' <summary>
    ''' The in-memory cache
    ''' </summary>
    Private ReadOnly _memoryCache As New MemoryCache("ResourcePackCache")

    ''' <summary>
    ''' The length of time to cache a ResourcePack
    ''' </summary>
    Private ReadOnly _cacheTimeout As TimeSpan = TimeSpan.FromMinutes(1)

    ''' <summary>
    ''' Fires when the pack is changed
    ''' </summary>
    Public Event PackChanged As IResourcePackService.PackChangedEventHandler Implements IResourcePackService.PackChanged

    Public Sub New(filesystemService As IFilesystemService, resourcesPackListService As IResourcePackListService)

        _filesystemService = filesystemService
        _resourcesPackListService = resourcesPackListService
    End Sub

    ''' <summary>
    ''' Gets the cache key for a ResourcePack's filepath
    ''' </summary>
    ''' <param name="filepath">The filepath.</param>
    Private Function GetCacheKey(filepath As String) As String
        Return $"ResourcePackCache:{filepath}"
    End Function

    ''' <summary>
    ''' Gets a ResourcePack from a filepath
    ''' </summary>
    ''' <param name="filePath">The filepath.</param>
    Public Function GetPack(filePath As String) As ResourcePack Implements IResourcePackService.GetPack

        Dim result As ResourcePack

        'get from cache if we can
        If _memoryCache.Contains(GetCacheKey(filePath)) Then
            result = DirectCast(_memoryCache(GetCacheKey(filePath)), ResourcePack)
        Else

            'read the pack from the file system
            Dim dataSerialiser = New DataContractSerializer(GetType(ResourcePack))
            Using stream = New StreamReader(filePath)
                Using reader As XmlReader = XmlReader.Create(stream)
                    result = CType(dataSerialiser.ReadObject(reader), ResourcePack)
                End Using
            End Using

            FillDefaults(result)
        End If

        Return result
    End Function

    Public Function CreatePack(packName As String, fileName As String) As ResourcePack Implements IResourcePackService.CreatePack
        Dim resourcePack = New ResourcePack

        resourcePack.Id = Guid.NewGuid().ToString()
        resourcePack.Name = packName

        FillDefaults(resourcePack)

        SavePack(resourcePack, fileName)
        Return resourcePack
    End Function

    Private Sub FillDefaults(pack As ResourcePack)

        If String.IsNullOrEmpty(pack.BrandColour) Then
            pack.BrandColour = "#416AA0"
        End If

        If pack.ShapeDrawProperties Is Nothing Then
            pack.ShapeDrawProperties = New Dictionary(Of EntityType, ShapeDrawProperties)
        End If

        If pack.AnnotationDrawProperties Is Nothing Then
            pack.AnnotationDrawProperties = ShapeDrawProperties.GetAnnotationDefaults()
        End If

        With pack.ShapeDrawProperties
            For Each kind As EntityType In [Enum].GetValues(GetType(EntityType)).Cast(Of EntityType)()
                If Not .ContainsKey(kind) Then
                    .Add(kind, ShapeDrawProperties.GetDefaults(kind))
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Saves a pack.
    ''' </summary>
    ''' <param name="pack">The pack.</param>
    ''' <param name="filename">The filename.</param>
    Public Sub SavePack(pack As ResourcePack, filename As String) Implements IResourcePackService.SavePack
        Dim dataSerialiser = New DataContractSerializer(GetType(ResourcePack))
        Using writer As New StreamWriter(filename)
            Using wr2 As XmlWriter = XmlWriter.Create(writer, New XmlWriterSettings() With {.Indent = True})
                dataSerialiser.WriteObject(wr2, pack)
            End Using
        End Using

        Cache(pack, filename)

        RaiseEvent PackChanged(pack)

    End Sub

    ''' <summary>
    ''' Caches the specified resource pack.
    ''' </summary>
    ''' <param name="resourcePack">The resource pack.</param>
    ''' <param name="filename">The filename.</param>
    Private Sub Cache(resourcePack As ResourcePack, filename As String)
        Dim cacheKey = GetCacheKey(filename)

        ' remove and re-add any cache hit
        If _memoryCache.Contains(cacheKey, Nothing) Then
            _memoryCache.Remove(cacheKey, CType(Nothing, String))
        End If

        _memoryCache.Add(cacheKey, resourcePack, (Now + Me._cacheTimeout))
    End Sub

    ''' <summary>
    ''' Gets the filepath for a file resource.
    ''' </summary>
    ''' <param name="resource">The resource.</param>
    ''' <returns>The filepath</returns>
    ''' <remarks>
    ''' Where necessary, it writes the raw file to the file system in the
    ''' session temporary folder, then returns this path
    ''' </remarks>
    Public Function GetTemporaryResourcePath(resource As FileResource) As String Implements IResourcePackService.GetTemporaryResourcePath
        Dim extension As String = ""

        Select Case resource.Type
            Case FileResource.FileType.Png
                extension = "png"
            Case FileResource.FileType.Jpg
                extension = "jpg"
        End Select

        Dim rawPath = $"{_filesystemService.SessionTemporaryFolder}\{resource.Md5}.{extension}"

        If Not File.Exists(rawPath) Then
            File.WriteAllBytes(rawPath, resource.Content)
        End If

        If resource.Type = FileResource.FileType.Jpg Then
            Dim pngPath = $"{_filesystemService.SessionTemporaryFolder}\{resource.Md5}.png"
            If Not File.Exists(pngPath) Then
                Using jpg = Drawing.Image.FromFile(rawPath)
                    jpg.Save(pngPath, Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
            rawPath = pngPath
        End If

        Return rawPath
    End Function

    ''' <summary>
    ''' Gets the deafult pack
    ''' </summary>
    ''' <returns>The default pack instance, or null.</returns>
    Public Function GetDefaultPack() As ResourcePack Implements IResourcePackService.GetDefaultPack
        Try

            Dim pack As ResourcePack = Nothing

            Dim defaultPackRef = _resourcesPackListService.GetResourcesPackList()?.DefaultPack

            If (defaultPackRef IsNot Nothing) Then
                Dim defaultPackPath = _resourcesPackListService.GetResourcesPackList()?.PackRefs?.FirstOrDefault(Function(ref) ref.Item1 = defaultPackRef)?.Item2

                pack = GetPack(defaultPackPath)
            End If

            Return pack
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
