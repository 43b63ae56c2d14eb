Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation

Namespace Services.Visualisation

Public Interface IFormattingOptionsProvider

    ''' <summary>
    ''' Results depend on both the EntityType and the pack, so one entity type may draw differently
    ''' across packs; annotations get one set per pack.
    ''' </summary>
    Function GetShapeDrawProperties(entityType As EntityType, pack As Models.FuseChartsPack) As ShapeDrawProperties

    Function GetAnnotationDrawProperties(pack As Models.FuseChartsPack) As ShapeDrawProperties

    ''' <summary>
    ''' Carries no arguments, so handlers must fetch new values through GetShapeDrawProperties or
    ''' GetAnnotationDrawProperties.
    ''' </summary>
    Event FormattingOptionsUpdated()

End Interface

End Namespace
