Imports System.Windows
Imports System.Windows.Media

Module VisualTreeExtensions
    ''' <summary>
    ''' Returns the first visual ancestor of the given type
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetVisualAncestor(Of T As Class)(d As DependencyObject) As T
        d = VisualTreeHelper.GetParent(d)
        While d IsNot Nothing
            Dim ancestor = TryCast(d, T)
            If ancestor IsNot Nothing Then Return ancestor
            d = VisualTreeHelper.GetParent(d)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Only an exact runtime type match counts here, so subclasses of type are not returned.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetVisualAncestor(d As DependencyObject, type As Type) As DependencyObject
        d = VisualTreeHelper.GetParent(d)
        While d IsNot Nothing
            If d.[GetType]() Is type Then
                Return d
            End If
            d = VisualTreeHelper.GetParent(d)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first visual descendent of the given type
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetVisualDescendent(Of T As DependencyObject)(d As DependencyObject) As T
        ' Returns the first match in pre-order, i.e. the first match along the leftmost branch of
        ' the tree.
        Return GetVisualDescendents(Of T)(d).FirstOrDefault()
    End Function


    ''' <summary>
    ''' This is a depth-first search. A child of type T whose name does not match is not searched
    ''' further, so its descendants are skipped. A null or empty name returns the first T found. A
    ''' null parent returns Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T

        ' Confirm parent is valid. 
        If parent Is Nothing Then
            Return Nothing
        End If

        Dim foundChild As T = Nothing

        Dim childrenCount As Integer = VisualTreeHelper.GetChildrenCount(parent)
        For index As Integer = 0 To childrenCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)

            ' If the child is not of the request child type child
            Dim childType = TryCast(child, T)
            If childType Is Nothing Then
                ' recursively drill down the tree
                foundChild = FindChild(Of T)(child, childName)

                ' If the child is found, break so we do not overwrite the found child. 
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(childName) Then
                Dim element = TryCast(child, FrameworkElement)
                ' If the child's name is set for search
                If element IsNot Nothing AndAlso element.Name = childName Then
                    ' if the child's name is of the request name
                    foundChild = TryCast(child, T)
                    Exit For
                End If
            Else
                ' child element found.
                foundChild = TryCast(child, T)
                Exit For
            End If
        Next

        Return foundChild
    End Function

    ''' <summary>
    ''' Returns a collection of descendent elements of the given type
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Iterator Function GetVisualDescendents(Of T As DependencyObject)(d As DependencyObject) As IEnumerable(Of T)
        For i = 0 To VisualTreeHelper.GetChildrenCount(d) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(d, i)
            If TypeOf child Is T Then
                Yield DirectCast(child, T)
            End If
            For Each childOfChild In GetVisualDescendents(Of T)(child)
                Yield childOfChild
            Next
        Next
    End Function

End Module
