Imports System.Windows
Imports System.Windows.Data

Public Class LinearSliderYConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Binding.DoNothing keeps the current target value until every input is set.
        If values Is Nothing OrElse values.Length = 0 OrElse values.Any(Function(v) (v Is Nothing) OrElse (v Is DependencyProperty.UnsetValue)) Then
            Return Binding.DoNothing
        End If

        Dim value = CDbl(values(0)),
            sliderHeight = CDbl(values(1)),
            thumbHeight = CDbl(values(2))

        ' The inputs are value, slider height and thumb height, in that order. For example, value
        ' 0.25, slider height 200 and thumb height 10 give 0.75 * 200 - 5 = 145.
        Return (1 - value) * sliderHeight - thumbHeight / 2
    End Function

    Public Function ConvertBack(value As Object, targetType As Type(), parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
