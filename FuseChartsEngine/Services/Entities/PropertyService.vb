Imports FuseChartsEngine.Models.Entities


Namespace Services.Entities
    ''' <summary>
    ''' Holds a fixed table of which extra fields each EntityType carries and turns each entry into
    ''' new ExtraProperty objects. EntityService uses these when creating, retyping and normalising
    ''' entities.
    ''' </summary>
    Public Class PropertyService
        Implements IPropertyService

        ''' <summary>
        ''' Filled once by the constructor. Each array's order is the order in which fields are
        ''' yielded and added to ExtraProperties.
        ''' </summary>
        Private _propertyTypes As IDictionary(Of EntityType, IEnumerable(Of ExtraProperty.PropertyType))

        Public Sub New()
            ' Only types listed with Ownership get an OwnershipProperty, and only those listed
            ' with Control get a ControlProperty. Individual gets neither, and TrusteeCompany gets
            ' Control only.
            _propertyTypes = New Dictionary(Of EntityType, IEnumerable(Of ExtraProperty.PropertyType)) From {
                {EntityType.Individual, {
                    ExtraProperty.PropertyType.Birthday,
                    ExtraProperty.PropertyType.Abn,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.Company, {
                    ExtraProperty.PropertyType.Abn,
                    ExtraProperty.PropertyType.Acn,
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Ownership,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.Trust, {
                    ExtraProperty.PropertyType.TrustStart,
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Ownership,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.TrusteeCompany, {
                    ExtraProperty.PropertyType.Abn,
                    ExtraProperty.PropertyType.Acn,
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.Superfund, {
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Ownership,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.Partnership, {
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Ownership,
                    ExtraProperty.PropertyType.Abn,
                    ExtraProperty.PropertyType.Notes}},
                {EntityType.CorporateAgent, {
                    ExtraProperty.PropertyType.Abn,
                    ExtraProperty.PropertyType.Acn,
                    ExtraProperty.PropertyType.Control,
                    ExtraProperty.PropertyType.Ownership,
                    ExtraProperty.PropertyType.Notes}}
                }
        End Sub

        ''' <summary>
        ''' Dictionary which maps each EntityType of Entity to a list of property types that Entity can have.
        ''' </summary>
        Public ReadOnly Property PropertyTypes As IDictionary(Of EntityType, IEnumerable(Of ExtraProperty.PropertyType))
            Get
                ' Returns the live dictionary, so edits through it change every later lookup.
                Return _propertyTypes
            End Get
        End Property

        Public Function GetPropertyTypes(ByVal entityType As EntityType) As IEnumerable(Of ExtraProperty.PropertyType) Implements IPropertyService.GetPropertyTypes
            ' The dictionary indexer throws KeyNotFoundException for a type absent from the table.
            Return PropertyTypes(entityType)
        End Function

        ''' <summary>
        ''' Method that takes an Entity and gets the list of Extra Properties.
        ''' </summary>
        Public Iterator Function GetPropertyFieldsForEntity(ByVal entity As Entity) As IEnumerable(Of ExtraProperty) Implements IPropertyService.GetPropertyFieldsForEntity
            ' Because this is an iterator, nothing runs, including the lookup, until it is
            ' enumerated. A missing type therefore fails at enumeration, and each enumeration
            ' yields new objects.
            Dim associatedProperties = GetPropertyTypes(entity.EntityType)

            For Each propertyType In associatedProperties
                Select Case propertyType
                    ' Text fields start as empty strings. A property type with no matching case
                    ' yields nothing.
                    Case ExtraProperty.PropertyType.Abn, ExtraProperty.PropertyType.Acn, ExtraProperty.PropertyType.Notes
                        Yield New TextProperty(entity, propertyType, "")
                    Case ExtraProperty.PropertyType.Birthday, ExtraProperty.PropertyType.TrustStart
                        ' Date fields start with Nothing as their value.
                        Yield New DateProperty(entity, propertyType, Nothing)
                    Case ExtraProperty.PropertyType.Control
                        Yield New ControlProperty(entity, propertyType)
                    Case ExtraProperty.PropertyType.Ownership
                        Yield New OwnershipProperty(entity, propertyType)
                End Select
            Next
        End Function
    End Class
End Namespace
