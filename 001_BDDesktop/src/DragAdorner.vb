' Ghost of an item being moved. UpdateTranslation stores the drag offset and asks the layer to
' refresh, which makes it call GetDesiredTransform again.
Imports BridaTor.VM
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

' Draws a translucent representation of the item being dragged.
Public Class DragAdorner
    Inherits AdornerBase


    Dim _leftOffset As Double
    Dim _topOffset As Double


    Public Sub New(ByVal container As ItemsControl, ByVal visual As FrameworkElement, ByVal sz As Size, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double)
        ' A Barcode item's own Stretch, cast to the WPF enum, sizes the ghost the way the item is
        ' drawn; any other item is stretched to fill sz.
        MyBase.New(container, visual, sz, pivot, transform, zoom, If(TypeOf visual.DataContext Is Barcode, CType(CType(visual.DataContext, Barcode).Stretch, Stretch), Stretch.Fill))
    End Sub


    Public Sub UpdateTranslation(ByVal left As Double, ByVal top As Double)
        _leftOffset = left
        _topOffset = top

        If (_adornerLayer IsNot Nothing) Then
            _adornerLayer.Update(AdornedElement)
        End If
    End Sub


    ''' <summary>
    ''' The item's transform is applied first, then the offset, so offsets of (10, 5) move the ghost
    ''' 10 right and 5 down of where the item sits.
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As New GeneralTransformGroup()
        result.Children.Add(_Transform)

        result.Children.Add(New TranslateTransform(_leftOffset, _topOffset))
        Return result
    End Function

End Class
