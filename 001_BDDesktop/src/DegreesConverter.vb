' Formats an angle as text rounded to two decimals with a degree sign, so 45.678 becomes "45.68°";
' converting back gives Nothing.
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(String))>
Public Class DegreesConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' DirectCast needs a boxed Double, so an Integer or string value throws here.
        Return CStr(Math.Round(DirectCast(value, Double), 2)) & "°"
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
