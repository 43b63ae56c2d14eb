Namespace Services.Entities

Public Interface IEntityEditor

    ''' <summary>
    ''' Edit takes the whole pack; the other members pick items by the same string IDs that
    ''' IChartEditor's ToBeEdited events carry.
    ''' </summary>
    Sub Edit(pack As Models.FuseChartsPack)
    Sub EditEntity(entityID As String)
    Sub EditAnnotation(annotationID As String)
    Sub EditRelationship(parentID As String, childID As String)

End Interface

End Namespace
