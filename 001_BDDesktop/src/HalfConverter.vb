' Halves a number for display and doubles it on the way back, so 10 shows as 5 and an edited 5
' returns 10. Any numeric value is accepted, not only 0 to 1, and a non-numeric value throws.
Imports System.Globalization
Imports System.Windows.Data

' ReSharper disable once CheckNamespace
<ValueConversion(GetType(Double), GetType(Double))>
Public Class HalfConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not IsNumeric(value) Then Throw New ArgumentException("Parameter must be a number between 0 and 1.")
        Return CDbl(value) / 2
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not IsNumeric(value) Then Throw New ArgumentException("Parameter must be a number between 0 and 1.")
        Return CDbl(value) * 2
    End Function
End Class
