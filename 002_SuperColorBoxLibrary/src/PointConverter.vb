Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Turns a relative brush coordinate into pixels: the inputs are the coordinate (0 to 1) and the
''' control's size along that axis, so 0.25 of 200 gives 50.
''' </summary>
Public Class PointConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 OrElse values.Any(Function(v) (v Is Nothing) OrElse (v Is DependencyProperty.UnsetValue)) Then
            Return Binding.DoNothing
        End If
        Return CDbl(values(0)) * CDbl(values(1))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
