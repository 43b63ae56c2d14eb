Imports FuseChartsEngine.Models.Entities

Namespace Services.Entities
    ''' <summary>
    ''' Ownership and control links are stored on the owned or controlled entity, in its ownership
    ''' or control property, and never on the owner or controller. The Add methods check and insert
    ''' a single link. The Update methods replace the whole list and then send notifications.
    ''' </summary>
    Public Class RelationshipService
        Implements IRelationshipService

        ''' <summary>
        ''' Used only by the two Update methods. It re-sends the change so that entities linked to
        ''' the edited one refresh their descriptions.
        ''' </summary>
        Private ReadOnly _entityService As IEntityService

        Sub New(ByVal entityService As IEntityService)
            _entityService = entityService
        End Sub

        ''' <summary>
        ''' Raised by UpdateOwnerships and UpdateControls before UpdateEntity runs. It carries the
        ''' pack that holds the edited entity's list.
        ''' </summary>
        Public Event RelationshipsUpdated(ByVal pack As Models.FuseChartsPack) Implements IRelationshipService.RelationshipsUpdated


        ''' <summary>
        ''' Records owner as an owner of owned and raises no event. Only one record per owner Id is
        ''' kept, so a second call for the same pair replaces the first. For example, calls with
        ''' "50%" and then "60%" leave a single record holding "60%".
        ''' </summary>
        Public Sub AddOwnership(ByVal owner As Entity, ByVal owned As Entity, Optional ByVal ownershipInformation As String = Nothing) Implements IRelationshipService.AddOwnership
            If owner Is Nothing Then
                Throw New ArgumentNullException("owner")
            ElseIf owned Is Nothing Then
                Throw New ArgumentNullException("owned")
            End If

            ' Make sure the owned is even owned-able and that the owner is a permitted owner
            Dim ownedProperty = owned.GetOwnershipProperty()
            ' A Nothing property means the owned entity's type carries no ownership field, so no
            ' owner of any type is accepted.
            If ownedProperty Is Nothing Then
                Throw New InvalidConstraintException(String.Format("Entity {0} cannot be owned.", owned.Name))
            ElseIf Not ownedProperty.ValidOwnerTypes.Contains(owner.EntityType) Then
                Throw New InvalidConstraintException(String.Format("Entity {0} cannot be owned by {1}.", owned.Name, owner.Name))
            End If

            ' Create the Ownership object
            Dim newOwnership As New Ownership
            ' Both the reference and the Id are set. The Id is what a saved pack keeps. The
            ' reference is what UpdateEntity compares against.
            newOwnership.OwnedEntity = owned
            newOwnership.OwnedEntityId = owned.Id
            newOwnership.OwnerEntity = owner
            newOwnership.OwnerEntityId = owner.Id
            newOwnership.OwnershipInfo = ownershipInformation

            ' Remove any existing Ownership for this owner.
            Dim existingOwnership = ownedProperty.Ownerships.FirstOrDefault(Function(thisOwnership) thisOwnership.OwnerEntityId = owner.Id)
            ' The old record is removed before the add, so the list never holds two records for
            ' one owner.
            If existingOwnership IsNot Nothing Then ownedProperty.Ownerships.Remove(existingOwnership)

            ' Add the newOwnership.
            ownedProperty.Ownerships.Add(newOwnership)
        End Sub

        ''' <summary>
        ''' Works like AddOwnership for control links but has no info text. It keeps one record per
        ''' controller Id and raises no event.
        ''' </summary>
        Public Sub AddControl(ByVal controller As Entity, ByVal controlled As Entity) Implements IRelationshipService.AddControl
            If controller Is Nothing Then
                Throw New ArgumentNullException("controller")
            ElseIf controlled Is Nothing Then
                Throw New ArgumentNullException("controlled")
            End If

            ' Make sure the controlled is even controlled-able and that the controller is a permitted controller
            Dim controlledProperty = controlled.GetControlProperty()
            ' A Nothing property means the controlled entity's type carries no control field.
            If controlledProperty Is Nothing Then
                Throw New InvalidConstraintException(String.Format("Entity {0} cannot be controlled.", controlled.Name))
            ElseIf Not controlledProperty.ValidControllerTypes.Contains(controller.EntityType) Then
                Throw New InvalidConstraintException(String.Format("Entity {0} cannot be controlled by {1}.", controlled.Name, controller.Name))
            End If

            ' Create the Control object
            Dim newControl As New Control()
            newControl.ControlledEntity = controlled
            newControl.ControlledEntityId = controlled.Id
            newControl.ControllingEntity = controller
            newControl.ControllingEntityId = controller.Id

            ' Remove any existing control for this controller.
            Dim existingControl = controlledProperty.Controls.FirstOrDefault(Function(thisControl) thisControl.ControllingEntityId = controller.Id)
            If existingControl IsNot Nothing Then controlledProperty.Controls.Remove(existingControl)

            ' Add the newControl.
            controlledProperty.Controls.Add(newControl)
        End Sub

        ''' <summary>
        ''' Method that is called from the Control when a bulk update has occurred. Has no concrete record of which entity had which relationship. Therefore this method takes the owner and owneds, and updates them all
        ''' </summary>
        ''' <param name="entity"><see cref="Entity"/>- The Entity that represents the entity being owned (the 'Owned' or 'Child' entity). I.E the entity* with the Ownership property</param>
        ''' <param name="ownerships">The new List of ownerships for the Owned</param>
        Public Sub UpdateOwnerships(ByVal entity As Models.Entities.Entity, ByVal ownerships As IList(Of Models.Entities.Ownership)) Implements IRelationshipService.UpdateOwnerships
            ' Get the existing ownership.
            Dim ownedProperty = entity.GetOwnershipProperty()
            ' The list is cleared and rebuilt, so any owner missing from ownerships is dropped and
            ' an empty list removes every owner. Unlike AddOwnership, owner types are not checked
            ' here.
            ownedProperty.Ownerships.Clear()
            For Each nextOwnership In ownerships
                ' Only OwnerEntityId is read from each incoming item. The owned side is stamped
                ' from entity.
                nextOwnership.OwnedEntityId = entity.Id
                nextOwnership.OwnedEntity = entity
                ' The owner reference is looked up by Id in the same EntityList, so it points to
                ' the live object that UpdateEntity compares by reference.
                nextOwnership.OwnerEntity = entity.EntityList.GetEntityById(nextOwnership.OwnerEntityId)
                ownedProperty.Ownerships.Add(nextOwnership)
            Next

            ' Refreshes the owned entity's own owner text. The owners are notified through
            ' UpdateEntity below.
            entity.FirePropertyChanged("OwnedByDescription")

            ' Update both sides.
            RaiseEvent RelationshipsUpdated(entity.EntityList.Pack)
            ' Raises EntityChanged with Update. It also refreshes the descriptions of entities
            ' that this entity itself owns or controls.
            _entityService.UpdateEntity(entity)
        End Sub

        ''' <summary>
        ''' Same rebuild-and-notify sequence as UpdateOwnerships, applied to control links.
        ''' </summary>
        Public Sub UpdateControls(ByVal entity As Entity, ByVal controls As IList(Of Control)) Implements IRelationshipService.UpdateControls
            ' Get the existing controls.
            Dim controlledProperty = entity.GetControlProperty()
            ' Clearing first means the given list becomes the complete set of controllers. An
            ' empty list removes them all.
            controlledProperty.Controls.Clear()
            For Each nextControl In controls
                nextControl.ControlledEntityId = entity.Id
                nextControl.ControlledEntity = entity
                ' The controller is resolved by ControllingEntityId within the entity's own list.
                nextControl.ControllingEntity = entity.EntityList.GetEntityById(nextControl.ControllingEntityId)
                controlledProperty.Controls.Add(nextControl)
            Next

            ' Refreshes the controlled entity's text. Controllers are reached through
            ' UpdateEntity.
            entity.FirePropertyChanged("ControlledByDescription")

            ' Update both sides.
            RaiseEvent RelationshipsUpdated(entity.EntityList.Pack)
            ' Runs after the event, so pack listeners hear of the change before the per-entity
            ' refresh.
            _entityService.UpdateEntity(entity)
        End Sub
    End Class
End Namespace
