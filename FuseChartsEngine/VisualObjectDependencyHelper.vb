Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Helpers that climb the WPF tree from an element to its nearest ancestor of a wanted type,
''' starting either from an element or from a hit-test point.
''' </summary>
Module VisualObjectDependencyHelper
    ''' <summary>
    ''' Tries the content parent first, then the FrameworkContentElement's Parent, then a
    ''' FrameworkElement's logical Parent, and finally the visual parent.
    ''' </summary>
    Function GetParentObject(child As DependencyObject) As DependencyObject
        If child Is Nothing Then Return Nothing

        ' Need to check for ContentElement first because 

        ' ContentElement's reflected parent is 

        ' sometimes NOT the same as its logical parent.

        Dim contentElement As ContentElement = TryCast(child, ContentElement)
        Dim parentContentElement As DependencyObject

        If contentElement IsNot Nothing Then
            parentContentElement = ContentOperations.GetParent(contentElement)

            If parentContentElement IsNot Nothing Then
                Return parentContentElement
            End If

            Dim fce As FrameworkContentElement = TryCast(contentElement, FrameworkContentElement)
            Return If(fce IsNot Nothing, fce.Parent, Nothing)
        End If

        Dim fe = TryCast(child, FrameworkElement)

        If fe IsNot Nothing Then
            ' Use the logical parent first

            Dim parent As DependencyObject = fe.Parent

            If parent IsNot Nothing Then
                Return parent
            End If
        End If

        ' Use the visual parent.

        Return VisualTreeHelper.GetParent(child)
    End Function
    ''' <summary>
    ''' The child itself is never returned, only an ancestor that is a T or a subclass of T. The
    ''' search recurses once per level and returns Nothing at the root.
    ''' </summary>
    Public Function TryFindParent(Of T As DependencyObject)(child As DependencyObject) As T

        Dim parentObject As DependencyObject = GetParentObject(child)
        ' we've reached the end of the tree
        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent As T = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            'use recursion until it reaches a Parent of the correct type
            Return TryFindParent(Of T)(parentObject)
        End If

    End Function

    ''' <summary>
    ''' The point must be in the coordinates of reference. A hit element that is a T is returned
    ''' itself; otherwise the result comes from TryFindParent, so a hit on a cell's TextBlock climbs
    ''' up to its DataGridRow, and a hit outside the grid's rows returns Nothing.
    ''' </summary>
    Public Function TryFindFromPoint(Of T As DependencyObject)(reference As UIElement, point As Point) As T
        Dim element As DependencyObject = DirectCast(reference.InputHitTest(point), DependencyObject)

        If element Is Nothing Then
            Return Nothing
        ElseIf TypeOf element Is T Then
            Return DirectCast(element, T)
        End If
        Return TryFindParent(Of T)(element)
    End Function

End Module
