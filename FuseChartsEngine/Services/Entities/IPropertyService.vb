Imports FuseChartsEngine.Models.Entities

Namespace Services.Entities

Public Interface IPropertyService

    ''' <summary>
    ''' Works from an entity instance, whereas GetPropertyTypes below needs only an EntityType and
    ''' so can be called before any entity exists.
    ''' </summary>
    Function GetPropertyFieldsForEntity(entity As Entity) As IEnumerable(Of ExtraProperty)

    Function GetPropertyTypes(entityType As EntityType) As IEnumerable(Of ExtraProperty.PropertyType)

End Interface

End Namespace
