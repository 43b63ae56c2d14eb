' Fills a pack with a ready-made example structure through the entity and relationship services.
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Services.Samples
Public Class SampleProvider
    Implements ISampleProvider

    Private ReadOnly _entityService As IEntityService
    Private ReadOnly _relationshipService As IRelationshipService

    Public Sub New(entityService As IEntityService, relationshipService As IRelationshipService)
        _entityService = entityService
        _relationshipService = relationshipService
    End Sub

    Public Sub GetSample(pack As FuseChartsPack, type As SampleType) Implements ISampleProvider.GetSample
        ' Only SampleType.Simple is handled; any other value leaves the pack unchanged.
        Select Case type
            Case SampleType.Simple
                GetSimple(pack)
        End Select
    End Sub

    Private Sub GetSimple(pack As FuseChartsPack)
        ' The new entity list replaces whatever list the pack held before.
        Dim entityList = _entityService.CreateNewEntityList(pack)
        pack.EntityList = entityList

        pack.GroupName = "Mum and Dad"

        Dim TrusteeCompany = _entityService.AddEntity(EntityType.TrusteeCompany, entityList)
        TrusteeCompany.Name = "Trustee Company"
        Dim Trust = _entityService.AddEntity(EntityType.Trust, entityList)
        Trust.Name = "Fam Trust"
        Dim Dad = _entityService.AddEntity(EntityType.Individual, entityList)
        Dad.Name = "Dad"
        Dim Mum = _entityService.AddEntity(EntityType.Individual, entityList)
        Mum.Name = "Mum"

        ' The trustee company controls the trust and Dad controls the company, while each parent
        ' is passed an ownership value of "100" in the trust.
        _relationshipService.AddControl(TrusteeCompany, Trust)
        _relationshipService.AddControl(Dad, TrusteeCompany)
        _relationshipService.AddOwnership(Dad, Trust, "100")
        _relationshipService.AddOwnership(Mum, Trust, "100")
        ' Birthdays go onto the date properties that GetProperty returns for the two individuals.
        Dad.GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime = New DateTime(1943, 1, 13)
        Mum.GetProperty(Of DateProperty)(ExtraProperty.PropertyType.Birthday).DateTime = New DateTime(1954, 2, 13)

    End Sub
End Class
End Namespace
