' Dims an element to 0.2 opacity when its Boolean is False and shows it fully at 1.0 when True;
' other input types throw.
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(Double))>
Public Class BooleanToOpacityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then Return If(CType(value, Boolean), 1.0, 0.2)
        Throw New ArgumentException("value must be of type Boolean")
    End Function
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only exactly 1 converts back to True, so 0.2 or a partial opacity such as 0.9 gives
        ' False; the value must be a boxed Double.
        If TypeOf value Is Double Then Return CDbl(value) = 1
        Throw New ArgumentException("value must be of type Double")
    End Function
End Class
