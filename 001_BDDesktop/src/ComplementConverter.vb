' Returns 1 minus a number in the range 0 to 1 in both directions, so the conversion is its own
' inverse: 0.3 becomes 0.7, and 0.7 becomes 0.3.
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(Double))>
Public Class ComplementConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A value outside 0..1, or one that is not a number, ends in an exception instead of a
        ' result; both ends of the range are allowed.
        If Not IsNumeric(value) OrElse CDbl(value) < 0 Or CDbl(value) > 1 Then
            Throw New ArgumentException("Parameter must be a number between 0 and 1.")
        End If
        Return 1 - CDbl(value)
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not IsNumeric(value) OrElse CDbl(value) < 0 Or CDbl(value) > 1 Then
            Throw New ArgumentException("Parameter must be a number between 0 and 1.")
        End If
        Return 1 - CDbl(value)
    End Function
End Class
