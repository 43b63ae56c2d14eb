Imports FuseChartsEngine.Models.Entities

Namespace Services.Entities
    ''' <summary>
    ''' Creates, retypes, deletes and re-signals entities inside an EntityList. It raises
    ''' EntityChanged with Add, Delete or Update so listeners can save and redraw. The extra fields
    ''' for each entity come from the injected property service.
    ''' </summary>
    Public Class EntityService
        Implements IEntityService

        Private ReadOnly _propertyService As IPropertyService

        Public Event EntityChanged(ByVal entity As Entity, ByVal changeType As IEntityService.ChangeType) Implements IEntityService.EntityChanged

        Sub New(ByVal propertyService As IPropertyService)
            _propertyService = propertyService
        End Sub

        ''' <summary>
        ''' The default names also act as a marker. ChangeEntityType renames only an entity whose
        ''' name still equals its type's default. For example, "New Trust" becomes "New Company"
        ''' when the Trust is retyped to Company, but "Smith Family Trust" stays as it is. Types not
        ''' listed fall back to "New Entity".
        ''' </summary>
        Private Function GetDefaultName(ByVal entityType As EntityType) As String
            Dim newName As String = "New Entity"
            Select Case entityType
                Case EntityType.Individual
                    newName = "New Individual"
                Case EntityType.Company
                    newName = "New Company"
                Case EntityType.Trust
                    newName = "New Trust"
                Case EntityType.TrusteeCompany
                    newName = "New Trustee Company"
                Case EntityType.Partnership
                    newName = "New Partnership"
                Case EntityType.Superfund
                    newName = "New Superfund"
                Case EntityType.CorporateAgent
                    newName = "New Corporate Agent"
            End Select
            Return newName
        End Function

        ''' <summary>
        ''' Create a new empty EntityList
        ''' </summary>
        ''' <param name="pack"><see cref="Models.FuseChartsPack"/>- Parent pack that will hold this EntityList</param>
        ''' <returns><see cref="Models.Entities.EntityList"/></returns>
        Public Function CreateNewEntityList(ByVal pack As Models.FuseChartsPack) As Models.Entities.EntityList Implements IEntityService.CreateNewEntityList
            ' The list starts empty and points back to pack. NormalisePack uses this when a loaded
            ' pack has no list.
            Return New EntityList With {.Pack = pack}
        End Function

        ''' <summary>
        ''' The entity is added before Add is raised, so handlers already find it in the list.
        ''' </summary>
        Public Function AddEntity(ByVal entityType As EntityType, ByVal entityList As EntityList) As Entity Implements IEntityService.AddEntity
            Dim entity = CreateEntity(entityType, entityList)
            entityList.Add(entity)
            RaiseEvent EntityChanged(entity, IEntityService.ChangeType.Add)
            Return entity
        End Function

        Private Function CreateEntity(ByVal entityType As EntityType, ByVal entityList As EntityList) As Entity
            Dim entity As New Entity
            ' A fresh Guid string. Ownership and control records refer to entities by this Id.
            entity.Id = Guid.NewGuid().ToString()
            entity.EntityType = entityType
            entity.EntityList = entityList
            ' Trustee companies start hidden from the chart, and every other type starts shown.
            entity.ShowOnChart = entityType <> EntityType.TrusteeCompany
            ' EntityType must already be set, because the fields are chosen by type. The iterator
            ' is run once here, and the collection keeps the resulting objects.
            Dim extraPropertyFields = _propertyService.GetPropertyFieldsForEntity(entity)
            entity.ExtraProperties = New Collections.ObjectModel.ObservableCollection(Of ExtraProperty)(extraPropertyFields)
            entity.Name = GetDefaultName(entityType)
            Return entity
        End Function

        ''' <summary>
        ''' Changes the entity type of this Entity in place, and therefore resets all extra property fields.
        ''' </summary>
        ''' <param name="entity"><see cref="Entity"/>- Entity to change the EntityType of</param>
        ''' <param name="entityType"><see cref="EntityType"/>- NEW Entity Type to change to this entity</param>
        Public Sub ChangeEntityType(ByVal entity As Entity, ByVal entityType As EntityType) Implements IEntityService.ChangeEntityType
            ' The comparison uses the old type because EntityType is overwritten on the next line.
            ' Swapping the two lines would compare against the new default and never rename.
            If entity.Name = GetDefaultName(entity.EntityType) Then entity.Name = GetDefaultName(entityType)
            entity.EntityType = entityType
            ' All previous field values are dropped, including the ownership and control property
            ' objects. Fresh fields for the new type replace them. Links this entity holds on
            ' other entities are not touched.
            entity.ExtraProperties.Clear()
            Dim extraPropertyFields = _propertyService.GetPropertyFieldsForEntity(entity)
            For Each nextProperty In extraPropertyFields
                entity.ExtraProperties.Add(nextProperty)
            Next

            ' Remove and replace this entity in the list to force the data grid to refresh binding on the 'EntityType' field
            Dim entityIndex = entity.EntityList.IndexOf(entity)
            entity.EntityList.RemoveAt(entityIndex)
            entity.EntityList.Insert(entityIndex, entity)

            ' Raised after the re-insert, so bound views read the possibly new name and fields.
            entity.FirePropertyChanged("Name")
            entity.FirePropertyChanged("Details")
        End Sub

        ''' <summary>
        ''' Scans every entity in the same list and strips records where the deleted entity is the
        ''' owner or controller. Records where it is owned or controlled are stored on its own
        ''' properties, so they leave with it.
        ''' </summary>
        Public Sub DeleteEntity(ByVal entity As Entity) Implements IEntityService.DeleteEntity
            ' Remove any ownership that this entity holds in all entities.
            For Each nextEntity In entity.EntityList
                Dim ownershipProp = nextEntity.GetOwnershipProperty()
                If ownershipProp IsNot Nothing Then
                    ' The snapshot lets Remove run while looping. Removing from the collection
                    ' being enumerated would throw.
                    Dim allOwnerships = ownershipProp.Ownerships.ToArray()
                    For Each nextOwnership In allOwnerships
                        If nextOwnership.OwnerEntityId = entity.Id Then
                            ownershipProp.Ownerships.Remove(nextOwnership)
                        End If
                        ' Raised for every record examined, whether or not it was removed. An
                        ' entity with an empty list gets no notification here.
                        nextEntity.FirePropertyChanged("OwnedByDescription")
                    Next
                End If

                ' Remove any controls that this entity holds in all entities.
                Dim controlProperty = nextEntity.GetControlProperty()
                If controlProperty IsNot Nothing Then
                    ' Same snapshot reason as for ownerships above.
                    Dim allControls = controlProperty.Controls.ToArray()
                    For Each nextControl In allControls
                        If nextControl.ControllingEntityId = entity.Id Then
                            controlProperty.Controls.Remove(nextControl)
                        End If
                        nextEntity.FirePropertyChanged("ControlledByDescription")
                    Next
                End If
            Next

            ' The entity is removed only after the scan, which enumerates this same list. The
            ' Delete event follows, so handlers see it already gone.
            entity.EntityList.Remove(entity)
            RaiseEvent EntityChanged(entity, IEntityService.ChangeType.Delete)
        End Sub

        ''' <summary>
        ''' For resending that this Entity has been updated in some way, requiring it's pack to be saved, rendered, and notifying all other entities
        ''' that have links to this one of a potential display property change.
        ''' </summary>
        ''' <param name="entity"><see cref="Entity"/>- Entity to resend Updated signals for</param>
        Public Sub UpdateEntity(ByVal entity As Entity) Implements IEntityService.UpdateEntity
            ' Pass this change to any entity view models so they can save their packs
            RaiseEvent EntityChanged(entity, IEntityService.ChangeType.Update)

            ' Update any related entities that have relationships with this entity
            For Each nextEntity In entity.EntityList

                ' Update any entities that OWN this entity
                Dim ownerships = nextEntity.GetOwnershipProperty()?.Ownerships
                ' The ?. operator yields Nothing for entities without an ownership field, and
                ' those are skipped.
                If ownerships IsNot Nothing Then
                    For Each nextOwnership In ownerships
                        ' Compared by reference, not by Id, so a record whose OwnerEntity is unset
                        ' never matches.
                        If nextOwnership.OwnerEntity Is entity Then
                            ' The owned entity is the one notified, so everything this entity owns
                            ' refreshes its owned-by text.
                            nextOwnership.OwnedEntity.FirePropertyChanged("OwnedByDescription")
                        End If
                    Next
                End If

                ' Update any entities that CONTROL this entity
                Dim controls = nextEntity.GetControlProperty()?.Controls
                ' Entities without a control field give Nothing and are skipped.
                If controls IsNot Nothing Then
                    For Each nextControl In controls
                        If nextControl.ControllingEntity Is entity Then
                            ' Every entity this one controls refreshes its controlled-by text.
                            nextControl.ControlledEntity.FirePropertyChanged("ControlledByDescription")
                        End If
                    Next
                End If
            Next
        End Sub


        ''' <summary>
        ''' Take a FuseChartsPack that has come in from the JSON Deserialiser, and apply any last minute normalisation re-mapping for things that weren't able to
        ''' be set using ISerialisable.
        ''' </summary>
        ''' <param name="pack"><see cref="Models.FuseChartsPack"/>- Pack to perform normalisation on</param>
        Public Sub NormalisePack(ByVal pack As Models.FuseChartsPack) Implements IEntityService.NormalisePack

            ' Fix any problems with a JSON deserialised pack
            If pack.EntityList Is Nothing Then pack.EntityList = CreateNewEntityList(pack)
            ' Set unconditionally, so a list created above or read from the file points back to
            ' this pack.
            pack.EntityList.Pack = pack
            For Each nextEntity In pack.EntityList

                ' Set any new extra property items into Pack/Entity that may not exist from serialisation
                Dim extraFields = _propertyService.GetPropertyFieldsForEntity(nextEntity)
                For Each nextProp In extraFields
                    If Not nextEntity.ExtraProperties.Any(Function(thisProp) thisProp.Type = nextProp.Type) Then
                        nextEntity.ExtraProperties.Add(nextProp)
                    End If
                Next

                ' Parent Entity back to new pack entity. From JSON, we just get the IDs of the parent entities being owned and controlled
                ' We cannot repopulate the real objects because we don't know yet if the real object has been deserialised yet
                nextEntity.EntityList = pack.EntityList
            Next

        End Sub


    End Class
End Namespace
