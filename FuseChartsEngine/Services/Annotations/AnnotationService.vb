Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Annotations

Namespace Services.Annotations
    Public Class AnnotationService
        Implements IAnnotationService

        Public Event AnnotationChanged As IAnnotationService.AnnotationChangedEventHandler Implements IAnnotationService.AnnotationChanged

        ''' <summary>
        ''' Removes the annotation through its own AnnotationList back-reference, so that reference
        ''' must already be set by AddAnnotation or NormalisePack; listeners are told only after the
        ''' removal.
        ''' </summary>
        Public Sub DeleteAnnotation(annot As Annotation) Implements IAnnotationService.DeleteAnnotation
            annot.AnnotationList.Remove(annot)
            RaiseEvent AnnotationChanged(annot, IAnnotationService.ChangeType.Delete)
        End Sub

        ''' <summary>
        ''' Changes nothing itself: callers edit the annotation first, and this only tells
        ''' AnnotationChanged listeners to refresh.
        ''' </summary>
        Public Sub UpdateAnnotation(annot As Annotation) Implements IAnnotationService.UpdateAnnotation
            RaiseEvent AnnotationChanged(annot, IAnnotationService.ChangeType.Update)
        End Sub

        Public Function CreateNewAnnotationList(pack As FuseChartsPack) As AnnotationList Implements IAnnotationService.CreateNewAnnotationList
            Return New AnnotationList() With {
                .Pack = pack
            }
        End Function

        Public Function AddAnnotation(content As String, targetList As AnnotationList) As Annotation Implements IAnnotationService.AddAnnotation
            Dim newAnnotation = New Annotation(content)
            ' The back-reference is set before the list add and the event, so handlers and a later
            ' DeleteAnnotation can reach the owning list.
            newAnnotation.AnnotationList = targetList
            targetList.Add(newAnnotation)
            RaiseEvent AnnotationChanged(newAnnotation, IAnnotationService.ChangeType.Add)
            Return newAnnotation
        End Function

        ''' <summary>
        ''' Makes sure the pack has an annotation list and resets the list-to-pack and
        ''' annotation-to-list links; running it a second time leaves the same state.
        ''' </summary>
        Public Sub NormalisePack(pack As FuseChartsPack) Implements IAnnotationService.NormalisePack
            If (pack.AnnotationList Is Nothing) Then
                pack.AnnotationList = CreateNewAnnotationList(pack)
            End If

            pack.AnnotationList.Pack = pack

            For Each item As Annotation In pack.AnnotationList
                item.AnnotationList = pack.AnnotationList
            Next
        End Sub
    End Class
End Namespace
