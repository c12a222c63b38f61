Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' The distance of a gradient stop from the bottom of the designer: the inputs are the
''' GradientStop and the control's height. Every stop sits on the stop bar along the bottom edge.
''' </summary>
Public Class SplineHeightConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 OrElse Not TypeOf values(0) Is GradientStop OrElse Not TypeOf values(1) Is Double Then
            Return Binding.DoNothing
        End If
        Return 0.0
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
