Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Places a gradient stop along the stop bar: the inputs are the GradientStop and the control's
''' width, and the stop's Offset is its share of that width.
''' </summary>
Public Class SplinePositionConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 OrElse Not TypeOf values(0) Is GradientStop OrElse Not TypeOf values(1) Is Double Then
            Return Binding.DoNothing
        End If
        Return DirectCast(values(0), GradientStop).Offset * CDbl(values(1))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
