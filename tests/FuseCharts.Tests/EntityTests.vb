' Exercises the entity and relationship services on one pack. xUnit builds a new instance for each
' test, so every test gets its own pack, services and entity list. Add creates the list on first
' use and adds every entity to it, so relationships and deletions all see the same list. In
' AddOwnership and AddControl, the first argument is the owner or controller and the second is the
' entity owned or controlled, as the deletion test shows.
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.Samples
Imports Xunit

Public Class EntityTests
    Private ReadOnly _entityService As New EntityService(New PropertyService)
    Private ReadOnly _relationshipService As New RelationshipService(_entityService)
    Private ReadOnly _pack As New FuseChartsPack

    Private Function Add(type As EntityType) As Entity
        If _pack.EntityList Is Nothing Then _pack.EntityList = _entityService.CreateNewEntityList(_pack)
        Return _entityService.AddEntity(type, _pack.EntityList)
    End Function

    <Fact>
    Public Sub SimpleSampleHoldsTheFamilyGroup()
        Dim provider As New SampleProvider(_entityService, _relationshipService)

        provider.GetSample(_pack, SampleType.Simple)

        Dim entities = _pack.EntityList
        Assert.Equal({"Trustee Company", "Fam Trust", "Dad", "Mum"}, entities.Select(Function(e) e.Name))
        ' Fam Trust is second in the list, after its trustee company.
        Dim trust = entities(1)
        Assert.Equal("Trustee Company", trust.GetControlProperty().Controls.Single().ControllingEntity.Name)
        ' Dad and Mum are each recorded with ownership info 100.
        Assert.Equal({"Dad:100", "Mum:100"}, trust.GetOwnershipProperty().Ownerships.Select(Function(o) $"{o.OwnerEntity.Name}:{o.OwnershipInfo}"))
        Assert.Equal("Dad", entities(0).GetControlProperty().Controls.Single().ControllingEntity.Name)
    End Sub

    <Fact>
    Public Sub OwnerOfARefusedTypeThrows()
        Dim superfund = Add(EntityType.Superfund)
        Dim company = Add(EntityType.Company)

        ' A company may not own a superfund; the call throws before any ownership is recorded.
        Assert.Throws(Of InvalidConstraintException)(Sub() _relationshipService.AddOwnership(company, superfund, "50%"))
        Assert.Empty(superfund.GetOwnershipProperty().Ownerships)
    End Sub

    <Fact>
    Public Sub DeletingAnEntityRemovesItsOwnershipsAndControls()
        Dim person = Add(EntityType.Individual)
        Dim company = Add(EntityType.Company)
        Dim other = Add(EntityType.Individual)
        _relationshipService.AddOwnership(person, company, "60%")
        _relationshipService.AddOwnership(other, company, "40%")
        _relationshipService.AddControl(person, company)

        ' Deleting the owner drops its 60% ownership and its control, and leaves the other owner's
        ' 40% untouched.
        _entityService.DeleteEntity(person)

        Assert.DoesNotContain(person, _pack.EntityList)
        Assert.Equal({other.Id}, company.GetOwnershipProperty().Ownerships.Select(Function(o) o.OwnerEntityId))
        Assert.Empty(company.GetControlProperty().Controls)
    End Sub

    <Fact>
    Public Sub ChangeEntityTypeRenamesOnlyADefaultName()
        Dim unnamed = Add(EntityType.Trust)
        Dim named = Add(EntityType.Trust)
        named.Name = "Smith Family Trust"

        ' Only the unnamed trust still holds the default name for its type, so only it is renamed;
        ' the named trust changes type alone.
        _entityService.ChangeEntityType(unnamed, EntityType.Company)
        _entityService.ChangeEntityType(named, EntityType.Company)

        Assert.Equal("New Company", unnamed.Name)
        Assert.Equal("Smith Family Trust", named.Name)
        Assert.Equal(EntityType.Company, named.EntityType)
    End Sub
End Class
