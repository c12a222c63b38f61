' Colours a live-print expression indicator from the bindings dictionary itself. It is orange when
' the string dictionary in values(0) contains the Key of the EditableKeyValue in values(1), and
' gray otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class LivePrintExpressionToBrushConverter
	Implements IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

		If (Not values Is Nothing AndAlso
			values.Length = 2 AndAlso
			Not values(0) Is Nothing AndAlso
			Not values(0) Is DependencyProperty.UnsetValue AndAlso
			Not values(1) Is Nothing AndAlso
			Not values(1) Is DependencyProperty.UnsetValue AndAlso
			TypeOf values(0) Is Dictionary(Of String, String) AndAlso
			TypeOf values(1) Is BridaTor.VM.EditableKeyValue) Then
			Dim d As Dictionary(Of String, String) = CType(values(0), Dictionary(Of String, String))
			Dim kv As BridaTor.VM.EditableKeyValue = CType(values(1), BridaTor.VM.EditableKeyValue)
			' Only the pair's Key is checked; its value plays no part in the colour.
			If d IsNot Nothing AndAlso d.ContainsKey(kv.Key) Then
				Return Brushes.Orange
			Else
				Return Brushes.Gray
			End If
		End If

		' A wrong count, an unset value or a mistyped input falls through to gray, so a brush is
		' always returned.
		Return Brushes.Gray

	End Function
	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class
