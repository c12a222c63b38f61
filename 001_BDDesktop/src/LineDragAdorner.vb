' Ghost of a line being dragged, sized from the line object's Width and Height rather than from
' sz. UpdateTranslation stores the drag offset and refreshes the layer.
Imports BridaTor.VM
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media

' Draws a translucent representation of the Line item being dragged.
Public Class LineDragAdorner
    Inherits AdornerBase


    Dim _leftOffset As Double
    Dim _topOffset As Double
    Dim _LineObj As BridaTor.VM.Line

    Public Sub New(ByVal container As ItemsControl, ByVal visual As System.Windows.Shapes.Line, lineObj As BridaTor.VM.Line, ByVal sz As Size, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double)
        MyBase.New(container, visual, New Size(lineObj.Width, lineObj.Height), pivot, transform, zoom)
        _LineObj = lineObj
    End Sub


    Public Sub UpdateTranslation(ByVal left As Double, ByVal top As Double)
        _leftOffset = left
        _topOffset = top

        If (_adornerLayer IsNot Nothing) Then
            _adornerLayer.Update(AdornedElement)
        End If
    End Sub


    ''' <summary>
    ''' The item's transform comes first. The translation then adds the line's MinX and MinY to the
    ''' offset, so the ghost box starts at the line's top-left extent; for example, MinX 20 and an
    ''' offset of 5 give 25.
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As New GeneralTransformGroup()
        result.Children.Add(_Transform)
        'add offset for line delta
        result.Children.Add(New TranslateTransform(_leftOffset + _LineObj.MinX, _topOffset + _LineObj.MinY))
        Return result
    End Function

End Class
