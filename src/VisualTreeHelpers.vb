Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

''' <summary>
''' Static helpers that walk the visual tree. Elements inside templates that are not yet applied are
''' not found.
''' </summary>
Public Class VisualTreeHelpers
    ''' <summary>
    ''' Finds a Child of a given item in the visual tree. 
    ''' </summary>
    ''' <param name="parent">A direct parent of the queried item.</param>
    ''' <typeparam name="T">The type of the queried item.</typeparam>
    ''' <param name="childName">x:Name or Name of child. </param>
    ''' <returns>The first child item that matches the submitted type parameter. 
    ''' If not matching item can be found, 
    ''' a null reference is being returned.</returns>
    Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
        If parent Is Nothing Then Return Nothing

        Dim foundChild As T = Nothing

        ' Depth-first: the whole subtree of child i is searched before child i+1, so a T nested
        ' under the first child wins over a direct T child further along.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1

            ' A child of type T is never descended into. If its name does not match, its whole
            ' subtree is skipped and the loop moves on.
            Dim child = VisualTreeHelper.GetChild(parent, i)
            ' If the child is not of the request child type child
            If TypeOf child IsNot T Then
                ' recursively drill down the tree
                foundChild = FindChild(Of T)(child, childName)

                ' If the child is found, break so we do not overwrite the found child. 
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(childName) Then
                ' If the child's name is set for search
                Dim frameworkElement = TryCast(child, FrameworkElement)

                ' If the child's name is of the request name
                If frameworkElement IsNot Nothing _
                                AndAlso frameworkElement.Name = childName Then
                    ' name found, 
                    foundChild = DirectCast(child, T)
                    Exit For
                End If
            Else
                ' child element found.
                foundChild = DirectCast(child, T)
                ' With an empty or Nothing name, the first T reached is returned.
                Exit For
            End If
        Next
        Return foundChild
    End Function
    ''' <summary>
    ''' Same walk as FindChild by name, matching Tag against tag. A T with another Tag hides its
    ''' subtree the same way, and an empty tag returns the first T.
    ''' </summary>
    Public Shared Function FindChildByTag(Of T As DependencyObject)(parent As DependencyObject, tag As String) As T
        If parent Is Nothing Then Return Nothing

        Dim foundChild As T = Nothing

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1

            Dim child = VisualTreeHelper.GetChild(parent, i)
            ' If the child is not of the request child type child
            If TypeOf child IsNot T Then
                ' recursively drill down the tree
                foundChild = FindChildByTag(Of T)(child, tag)

                ' If the child is found, break so we do not overwrite the found child. 
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(tag) Then
                ' If the child's tag is set for search
                Dim frameworkElement = TryCast(child, FrameworkElement)

                ' If the child's tag is of the request tag
                If frameworkElement IsNot Nothing _
                    AndAlso frameworkElement.Tag = tag Then
                    ' tag found, 
                    foundChild = DirectCast(child, T)
                    Exit For
                End If
            Else
                ' child element found.
                foundChild = DirectCast(child, T)
                Exit For
            End If
        Next
        Return foundChild
    End Function
    ''' <summary>
    ''' Collects elements whose runtime type equals searchedType exactly, so derived types do not
    ''' match. A match is not searched below, so nested matches are not collected. Returns Nothing
    ''' only for a Nothing parent, otherwise a list that may be empty.
    ''' </summary>
    Public Shared Function FindChildren(parent As DependencyObject, searchedType As Type) As List(Of Object)
        If parent Is Nothing Then Return Nothing

        Dim result = New List(Of Object)()

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1

            Dim child = VisualTreeHelper.GetChild(parent, i)

            ' With searchedType Nothing, Equals is always False, so the whole tree is walked and
            ' the list stays empty.
            If Not child.[GetType]().Equals(searchedType) Then
                ' recursively drill down the tree
                result.AddRange(FindChildren(child, searchedType))
            ElseIf Not IsNothing(searchedType) Then
                Dim frameworkElement = TryCast(child, FrameworkElement)
                If frameworkElement IsNot Nothing _
                                AndAlso frameworkElement.[GetType]().Equals(searchedType) Then
                    ' type found, 
                    result.Add(child)
                End If
            Else
                result.Add(child)
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Finds a Child of a given item in the visual tree. 
    ''' </summary>
    ''' <param name="parent">A direct parent of the queried item.</param>
    ''' <typeparam name="T">The type of the queried item.</typeparam>
    ''' <returns>The first child item that matches the submitted type parameter. 
    ''' If not matching item can be found, 
    ''' a null reference is being returned.</returns>
    Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject) As T
        ' Same depth-first order as the named overload; the first T reached ends the search.
        If parent Is Nothing Then Return Nothing
        Dim foundChild As T = Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            ' If the child is not of the request child type child
            If TypeOf child IsNot T Then
                foundChild = FindChild(Of T)(child)
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            Else
                foundChild = DirectCast(child, T)
                Exit For
            End If
        Next
        Return foundChild
    End Function
    ''' <summary>
    ''' Finds a parent of a given item on the visual tree.
    ''' </summary>
    ''' <param name="parentName">x:Name or Name of Parent</param>
    ''' <param name="child">The item whose tree is searched.</param>
    ''' <returns>The root of the visual tree, if it matches the type parameter and parentName; otherwise nothing</returns>
    Public Shared Function FindParent(Of T As DependencyObject)(child As DependencyObject, parentName As String) As T
        If child Is Nothing Then Return Nothing
        Dim _parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If IsNothing(_parentObject) And Not IsNothing(TryCast(child, T)) Then
            Dim frameworkElement = TryCast(child, FrameworkElement)
            If frameworkElement IsNot Nothing _
                            AndAlso frameworkElement.Name = parentName Then
                Return DirectCast(child, T)
            End If
        ElseIf (Not IsNothing(_parentObject)) Then
            Return VisualTreeHelpers.FindParent(Of T)(_parentObject, parentName)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds a parent of a given item on the visual tree.
    ''' </summary>
    ''' <param name="child">The item whose tree is searched.</param>
    ''' <returns>The root of the visual tree, if it matches the type parameter; otherwise nothing</returns>
    Public Shared Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' Climbs to the root and returns it only if the root is a T; any T in between is ignored.
        ' For a button in a Window, FindParent(Of Window) gives the Window, but FindParent(Of
        ' Grid) gives Nothing even inside a Grid.
        If child Is Nothing Then Return Nothing
        Dim _parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If IsNothing(_parentObject) And Not IsNothing(TryCast(child, T)) Then
            Return DirectCast(child, T)
        ElseIf Not IsNothing(_parentObject) Then
            Return VisualTreeHelpers.FindParent(Of T)(_parentObject)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Nearest ancestor of type T, never the child itself. It crosses content elements through
    ''' GetParentObject.
    ''' </summary>
    Public Shared Function FindParentAlternative(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parentObject As DependencyObject = GetParentObject(child)

        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return FindParentAlternative(Of T)(parentObject)
        End If
    End Function
    Public Shared Function GetParentObject(child As DependencyObject) As DependencyObject

        If child Is Nothing Then
            Return Nothing
        End If

        ' handle content elements separately
        Dim contentElement As ContentElement = TryCast(child, ContentElement)
        ' VisualTreeHelper.GetParent throws for a ContentElement such as a Run, since it is not a
        ' Visual. Such elements take the content parent first, then the logical parent.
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
    ''' Finds a parent of a given item on the visual tree.
    ''' </summary>
    ''' <param name="child">A direct or indirect child of the queried item.</param>
    ''' <returns>The first matching parent of the queried type parameter.
    ''' If no matching item can be found, returns nothing</returns>
    Public Shared Function FindFirstParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' Nearest ancestor of type T in the visual tree, excluding the child. A content element
        ' passed in makes VisualTreeHelper.GetParent throw.
        If child Is Nothing Then Return Nothing
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If Not IsNothing(TryCast(parentObject, T)) Then
            Return DirectCast(parentObject, T)
        ElseIf Not IsNothing(parentObject) Then
            Return VisualTreeHelpers.FindFirstParent(Of T)(parentObject)
        End If
        Return Nothing
    End Function
    ''' <summary>
    '''  http://social.msdn.microsoft.com/Forums/de-DE/csharplanguage/thread/05bb0b44-d9e9-4ec3-9b2a-2275f4cd91fb
    ''' </summary>
    Public Shared Function XamlClone(Of T As Class)(original As T) As T
        ' Deep copy through a XAML round trip. Only what XamlWriter serializes survives, so event
        ' handlers attached in code are not copied.
        If original Is Nothing Then Return Nothing
        Dim value As Object
        Using memory = New MemoryStream()
            XamlWriter.Save(original, memory)
            ' Save leaves the stream at its end; Load must read from the start.
            memory.Seek(0, SeekOrigin.Begin)
            value = XamlReader.Load(memory)
        End Using
        ' Nothing if the loaded root is not a T.
        Return If(TypeOf value Is T, CType(value, T), Nothing)
    End Function
End Class
