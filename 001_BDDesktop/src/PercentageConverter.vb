' Shows a fraction as a whole percentage, so 0.256 shows as "26%", and parses "26%" back to the
' Single 0.26.
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(String))>
Public Class PercentageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Math.Round uses banker's rounding, so 0.125 shows as "12%" rather than 13%.
        Return CStr(Math.Round(DirectCast(value, Double) * 100.0, 0)) & "%"
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CSng(value.ToString.Replace("%", "")) / 100.0F
    End Function
End Class
