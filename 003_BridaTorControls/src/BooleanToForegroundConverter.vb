' Maps True to the brush passed as the converter parameter and False to a transparent brush, so an
' element's colour shows only while a flag is on.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

<ValueConversion(GetType(Boolean), GetType(Brush))>
Public Class BooleanToForegroundConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

		If CBool(value) Then
			' If the binding supplies no ConverterParameter, True yields Nothing rather than a
			' brush.
			Return parameter
		Else
			Return Brushes.Transparent
		End If

	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Only the transparent brush that Convert gives for False converts back to False.
		Return value IsNot Brushes.Transparent
	End Function
End Class
