' Turns a text decoration value into a WPF TextDecorationCollection by parsing its name, so the
' names must match the decoration names that WPF parses.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(BridaTor.VM.TextDecorationType), GetType(TextDecorationCollection))>
Public Class TextDecorationConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' "None" gives Nothing, which leaves the text without decorations.
		If value.ToString = "None" Then
			Return Nothing
		End If
		' For example, "Underline" parses to the underline collection; a name the parser does not
		' know throws.
		Return TextDecorationCollectionConverter.ConvertFromString(value.ToString)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Nothing
	End Function
End Class
