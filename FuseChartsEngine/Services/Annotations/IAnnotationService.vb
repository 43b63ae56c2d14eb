Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Annotations

Namespace Services.Annotations

Public Interface IAnnotationService
    Function CreateNewAnnotationList(pack As FuseChartsPack) As AnnotationList
    ''' <summary>
    ''' Takes the target list as well as the text and returns the Annotation created for that
    ''' content.
    ''' </summary>
    Function AddAnnotation(content As String, annotationList As AnnotationList) As Annotation
    Sub DeleteAnnotation(annot As Annotation)
    Sub UpdateAnnotation(annot As Annotation)
    Sub NormalisePack(pack As FuseChartsPack)
    ''' <summary>
    ''' Handlers receive the annotation and a value of the nested ChangeType below, referred to as
    ''' IAnnotationService.ChangeType.
    ''' </summary>
    Event AnnotationChanged(annot As Annotation, changeType As ChangeType)
    ''' <summary>
    ''' This enum is a separate type from IEntityService.ChangeType despite the shared name, and it
    ''' has no RelationshipChanged member.
    ''' </summary>
    Enum ChangeType
        Add
        Delete
        Update
    End Enum
End Interface

End Namespace
