' Combines three numeric bindings as the first plus the second times the third. For example, 0.2,
' 0.5 and 1.6 give 0.2 + 0.8 = 1.0.
Imports System.Windows
Imports System.Windows.Data

Public Class RadialGradientRadiusConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length = 0 OrElse values.Any(Function(value) (value Is Nothing) OrElse (value Is DependencyProperty.UnsetValue)) Then
            ' Unresolved bindings leave the target unchanged and never reach the numeric checks.
            Return Binding.DoNothing
        End If

        ' Exactly three values are required. IsNumeric also accepts numeric strings, which CDbl
        ' then parses. Any other count or type throws.
        If values.Length = 3 AndAlso IsNumeric(values(0)) AndAlso IsNumeric(values(1)) AndAlso IsNumeric(values(2)) Then
            Return CDbl(values(0)) + CDbl(values(1)) * CDbl(values(2))
        Else
            Throw New InvalidCastException("This converter expects 3 numeric values.")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
