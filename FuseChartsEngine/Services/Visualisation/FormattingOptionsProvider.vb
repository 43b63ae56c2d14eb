' Supplies shape and annotation drawing properties from the default resource pack, and falls back
' to built-in defaults when no default pack can be loaded. It also re-raises resource pack changes
' as FormattingOptionsUpdated.
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.Resources

Namespace Services.Visualisation
''' <summary>
''' Holds the format options configured for the chart.
''' </summary>
Public Class FormattingOptionsProvider
    Implements IFormattingOptionsProvider

    Private ReadOnly _resourcePackService As IResourcePackService

    Public Sub New(resourcePackService As IResourcePackService)
        _resourcePackService = resourcePackService

        ' Every pack save is forwarded with the pack argument ignored, so listeners only learn
        ' that options may have changed.
        AddHandler _resourcePackService.PackChanged, Sub(pack As ResourcePack) RaiseEvent FormattingOptionsUpdated()

    End Sub

    Public Function GetShapeDrawProperties(entityType As EntityType, pack As FuseChartsEngine.Models.FuseChartsPack) As ShapeDrawProperties Implements IFormattingOptionsProvider.GetShapeDrawProperties
        ' GetDefaultPack returns Nothing on any failure or when no default is set, which leads to
        ' the fallback below.
        Dim defaultPack As ResourcePack = _resourcePackService.GetDefaultPack()

        ' FillDefaults gives a loaded pack an entry for every EntityType, so the lookup finds its
        ' key; the null-conditional covers only a missing default pack.
        Dim result = defaultPack?.ShapeDrawProperties.Item(entityType)

        If result Is Nothing Then
            result = ShapeDrawProperties.GetDefaults(entityType)
        End If

        Return result
    End Function

    Public Function GetAnnotationDrawProperties(pack As Models.FuseChartsPack) As ShapeDrawProperties Implements IFormattingOptionsProvider.GetAnnotationDrawProperties
        Dim defaultPack As ResourcePack = _resourcePackService.GetDefaultPack

        Dim result = defaultPack?.AnnotationDrawProperties

        If result Is Nothing Then
            result = ShapeDrawProperties.GetAnnotationDefaults
        End If

        Return result
    End Function

    Public Event FormattingOptionsUpdated As IFormattingOptionsProvider.FormattingOptionsUpdatedEventHandler Implements IFormattingOptionsProvider.FormattingOptionsUpdated
End Class
End Namespace
