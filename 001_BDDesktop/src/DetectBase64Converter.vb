' Replaces any string longer than 255 characters with a fixed placeholder for display, and passes
' shorter strings, Nothing and empty strings through unchanged.
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(String))>
Public Class DetectBase64Converter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim strValue As String = value

        If String.IsNullOrEmpty(strValue) Then Return strValue
        If strValue.Length > 255 Then Return "<Binary Image Data>"
        Return strValue
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim strValue As String = value

        If String.IsNullOrEmpty(strValue) Then Return strValue
        ' A long value is ignored on the way back, so this binding leaves the source unchanged
        ' instead of writing the long string to it.
        If strValue.Length > 255 Then Return Binding.DoNothing
        Return strValue
    End Function
End Class
