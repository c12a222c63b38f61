' Ghost used around the pivot. Stretch.None draws the visual at its own size inside the sz box
' instead of stretching it, and UpdateTranslation stores an offset and refreshes the layer.
Imports BridaTor.VM
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

' Draws a translucent representation of the item being dragged.
Public Class PivotAdorner
    Inherits AdornerBase


    Dim _leftOffset As Double
    Dim _topOffset As Double

    Public Sub New(ByVal container As ItemsControl, ByVal visual As FrameworkElement, ByVal sz As Size, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double)
        MyBase.New(container, visual, sz, pivot, transform, zoom, Stretch.None)
    End Sub


    Public Sub UpdateTranslation(ByVal left As Double, ByVal top As Double)
        _leftOffset = left
        _topOffset = top

        If (_adornerLayer IsNot Nothing) Then
            _adornerLayer.Update(AdornedElement)
        End If
    End Sub


    ''' <summary>
    ''' Translates first, then applies the item's transform, so the pivot plus the offset is
    ''' transformed along with the item; for example, pivot (50, 40) and offset (3, 0) translate by
    ''' (53, 40).
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As New GeneralTransformGroup()

        result.Children.Add(New TranslateTransform(_Pivot.X + _leftOffset, _Pivot.Y + _topOffset))
        result.Children.Add(_Transform)

        Return result
    End Function

End Class
