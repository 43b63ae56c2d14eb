Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities


Namespace Services.Entities

Public Interface IEntityService
    Function CreateNewEntityList(pack As FuseChartsPack) As EntityList
    ''' <summary>
    ''' Takes the new entity's type and its target list; ChangeEntityType exists separately, so an
    ''' entity's type can change after creation.
    ''' </summary>
    Function AddEntity(entityType As EntityType, entityList As EntityList) As Entity
    Sub ChangeEntityType(entity As Entity, entityType As EntityType)
    Sub DeleteEntity(entity As Entity)
    ''' <summary>
    ''' Handlers receive the entity and a value of the nested ChangeType below.
    ''' </summary>
    Event EntityChanged(entity As Entity, changeType As ChangeType)
    Sub UpdateEntity(entity As Entity)
    Sub NormalisePack(pack As FuseChartsPack)

    ''' <summary>
    ''' RelationshipChanged is the one value that IAnnotationService.ChangeType lacks.
    ''' </summary>
    Enum ChangeType
        Add
        Delete
        Update
        RelationshipChanged
    End Enum
End Interface

End Namespace
