Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(String))>
Public Class PointToInchConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' 144 becomes "1.5" followed by an inch mark. The value must be a boxed Double, and
        ' rounding is to two places.
        Return Math.Round(DirectCast(value, Double) / 96.0, 2).ToString() & """"
    End Function
    ''' <summary>
    ''' One-way, so edits are not converted back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
