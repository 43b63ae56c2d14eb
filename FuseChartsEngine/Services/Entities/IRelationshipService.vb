Imports FuseChartsEngine.Models.Entities

Namespace Services.Entities

Public Interface IRelationshipService

    ''' <summary>
    ''' ownershipInfo defaults to Nothing, so an ownership can be added with no extra detail;
    ''' AddControl takes no such argument.
    ''' </summary>
    Sub AddOwnership(owner As Entity, owned As Entity, Optional ownershipInfo As String = Nothing)

    Sub AddControl(controller As Entity, controlled As Entity)

    ''' <summary>
    ''' Works from the owned side with a full list of Ownership items, whereas AddOwnership adds a
    ''' single owner-owned pair; UpdateControls does the same for the controlled side.
    ''' </summary>
    Sub UpdateOwnerships(owned As Entity, ownerships As IList(Of Ownership))

    Sub UpdateControls(controlled As Entity, controls As IList(Of Control))

    Event RelationshipsUpdated(pack As Models.FuseChartsPack)

End Interface

End Namespace
