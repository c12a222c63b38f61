' Turns True into bold and False into normal font weight, and maps back by treating only Bold as
' True; a value of the wrong type throws ArgumentException in either direction.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(FontWeight))>
Public Class BooleanToFontWeightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then Return If(CType(value, Boolean), FontWeights.Bold, FontWeights.Normal)
        Throw New ArgumentException("value must be of type Boolean")
    End Function
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Any weight other than Bold, including SemiBold or Black, converts back to False.
        If TypeOf value Is FontWeight Then Return CType(value, FontWeight) = FontWeights.Bold
        Throw New ArgumentException("value must be of type FontWeight")
    End Function
End Class
