' Turns a wheel, a selected colour and an element size into one coordinate that centres the
' element over that colour on the wheel. The parameter picks X or Y, so each axis needs its own
' binding.
Imports System.Windows
Imports System.Windows.Data

Public Class ColorParamsToPositionConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length = 0 OrElse values.Any(Function(value) (value Is Nothing) OrElse (value Is DependencyProperty.UnsetValue)) Then
            ' If any input is missing or unset, the result is 0.0 and no cast is tried.
            Return 0.0
        End If

        ' Value must be offset to center the object around the point (so, subtract half width/height from the pointing value)

        Dim wheel = DirectCast(values(0), ColorWheel)
        Dim selectedColor = DirectCast(values(1), Media.Color)
        ' This is negative half the size, so a size of 10 gives -5. That shifts the point up and
        ' left, so the element's centre lands on the colour.
        Dim offset = DirectCast(values(2), Double) / (-2)

        Select Case parameter.ToString()
            Case "X" : Return wheel.ColorToPoint(selectedColor, offset).X
            Case "Y" : Return wheel.ColorToPoint(selectedColor, offset).Y
            Case Else : Throw New ArgumentException("parameter must be X or Y.")
        End Select

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
