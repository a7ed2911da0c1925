Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public NotInheritable Class UIHelpers
    ''' <summary>
    ''' Private constructor: the class holds only shared members and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Finds a parent of a given item on the visual tree.
    ''' </summary>
    ''' <typeparam name="T">The type of the queried item.</typeparam>
    ''' <param name="child">A direct or indirect child of the
    ''' queried item.</param>
    ''' <returns>The first parent item that matches the submitted
    ''' type parameter. If not matching item can be found, a null
    ''' reference is being returned.</returns>
    Public Shared Function TryFindParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' Starts at the parent, so the child itself is never returned even if it is a T.
        Dim parentObject As DependencyObject = GetParentObject(child)

        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return TryFindParent(Of T)(parentObject)
        End If
    End Function
    ''' <summary>
    ''' This method is an alternative to WPF's
    ''' <see cref="VisualTreeHelper.GetParent" /> method, which also
    ''' supports content elements. Do note, that for content elements,
    ''' this method falls back to the logical tree of the element.
    ''' </summary>
    ''' <param name="child">The item to be processed.</param>
    ''' <returns>The submitted item's parent, if available. Otherwise null.</returns>
    Public Shared Function GetParentObject(child As DependencyObject) As DependencyObject

        If child Is Nothing Then
            Return Nothing
        End If

        ' handle content elements separately
        Dim contentElement As ContentElement = TryCast(child, ContentElement)
        If contentElement IsNot Nothing Then
            Dim parent = ContentOperations.GetParent(contentElement)
            If parent IsNot Nothing Then
                Return parent
            End If

            Dim fce As FrameworkContentElement = TryCast(contentElement, FrameworkContentElement)
            Return If(fce IsNot Nothing, fce.Parent, Nothing)
        End If

        ' if it's not a ContentElement, rely on VisualTreeHelper
        Return VisualTreeHelper.GetParent(child)
    End Function
    ''' <summary>
    ''' Pushes the current target value of each listed property to its source, on obj and every
    ''' visual descendant. This commits edits whose bindings update on LostFocus or Explicit.
    ''' Properties without a binding are skipped, and with no properties the tree is walked without
    ''' effect.
    ''' </summary>
    Public Shared Sub UpdateBindingSources(obj As DependencyObject, ParamArray properties As DependencyProperty())
        For Each [property] As DependencyProperty In properties
            Dim binding As BindingExpression = BindingOperations.GetBindingExpression(obj, [property])
            If binding IsNot Nothing Then
                binding.UpdateSource()
            End If
        Next

        Dim childCount As Integer = VisualTreeHelper.GetChildrenCount(obj)

        For i As Integer = 0 To childCount - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            UpdateBindingSources(child, properties)
        Next
    End Sub
    ''' <summary>
    ''' Tries to locate a given item within the visual tree,
    ''' starting with the dependency object at a given position. 
    ''' </summary>
    ''' <typeparam name="T">The type of the element to be found
    ''' on the visual tree.</typeparam>
    ''' <param name="reference">The main element which is used to perform
    ''' hit testing.</param>
    ''' <param name="point">The position to be evaluated on the origin.</param>
    Public Shared Function TryFindFromPoint(Of T As DependencyObject)(reference As UIElement, point As Point) As T
        ' point is in reference's coordinates. InputHitTest returns the topmost element visible to
        ' hit testing, or Nothing.
        Dim element As DependencyObject = TryCast(reference.InputHitTest(point), DependencyObject)

        If element Is Nothing Then
            Return Nothing
        ElseIf TypeOf element Is T Then
            ' The hit element itself counts as a match before its ancestors are searched.
            Return DirectCast(element, T)
        Else
            Return TryFindParent(Of T)(element)
        End If
    End Function
End Class
