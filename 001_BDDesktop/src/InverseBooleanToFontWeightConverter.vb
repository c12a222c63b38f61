' Gives normal weight for True and bold for False, the reverse of BooleanToFontWeightConverter;
' other input types throw ArgumentException in either direction.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(FontWeight))>
Public Class InverseBooleanToFontWeightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then Return If(CType(value, Boolean), FontWeights.Normal, FontWeights.Bold)
        Throw New ArgumentException("value must be of type Boolean")
    End Function
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Converting back yields False only for Bold, so Normal and every other weight, such as
        ' SemiBold, give True.
        If TypeOf value Is FontWeight Then Return Not CType(value, FontWeight) = FontWeights.Bold
        Throw New ArgumentException("value must be of type FontWeight")
    End Function
End Class
