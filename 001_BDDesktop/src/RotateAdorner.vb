' Ghost of an item being rotated. UpdateRotation stores the angle in degrees and refreshes the
' layer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

' Draws a translucent representation of the item being rotated.
Public Class RotateAdorner
    Inherits AdornerBase


    Dim _angle As Double
    Dim _center As Point

    Public Sub New(ByVal container As ItemsControl, ByVal visual As FrameworkElement, ByVal sz As Size, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double)
        MyBase.New(container, visual, sz, pivot, transform, zoom)
    End Sub


    Public Sub UpdateRotation(ByVal ang As Double)
        _angle = ang

        If (_adornerLayer IsNot Nothing) Then
            _adornerLayer.Update(AdornedElement)
        End If
    End Sub


    ''' <summary>
    ''' Rotates about the pivot, then applies only the second child of the item's TransformGroup, so
    ''' that group needs at least two children, and its other children are left out.
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As New GeneralTransformGroup()
        result.Children.Add(New RotateTransform(_angle, _Pivot.X, _Pivot.Y))
        result.Children.Add(_Transform.Children(1))
        Return result
    End Function

End Class
