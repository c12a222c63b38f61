' Adds the converter parameter to the bound number and subtracts it again when converting back, so
' value 3 with parameter 2 shows 5, and an edited 5 returns 3.
Imports System.Windows.Data

Public Class IncrementByConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If Not IsNumeric(value) OrElse Not IsNumeric(parameter) Then
            Throw New ArgumentException("Value and Parameter must be numbers.")
        End If
        ' Val reads the text form of each argument, so a string parameter from markup such as "2"
        ' works like the number 2.
        Return Val(value) + Val(parameter)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not IsNumeric(value) OrElse Not IsNumeric(parameter) Then
            Throw New ArgumentException("Value and Parameter must be numbers.")
        End If
        Return Val(value) - Val(parameter)
    End Function
End Class
