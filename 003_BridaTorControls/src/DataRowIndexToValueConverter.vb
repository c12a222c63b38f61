' Reads one cell of a DataRowView for a multi-binding: values(0) is the row and values(1) is the
' column index. Exactly four values are required, though only the first two are read.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class DataRowIndexToValueConverter
	Implements IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
		' A missing row or index returns UnsetValue, so WPF falls back to the target's default;
		' values(2) and values(3) are not checked.
		If (values Is Nothing OrElse
			values.Length <> 4 OrElse
			values(0) Is Nothing OrElse
			values(0) Is DependencyProperty.UnsetValue OrElse
			values(1) Is Nothing OrElse
			values(1) Is DependencyProperty.UnsetValue) Then
			Return DependencyProperty.UnsetValue
		Else
			Dim rowView As System.Data.DataRowView = CType(values(0), System.Data.DataRowView)
			Dim index As Integer = DirectCast(values(1), Integer)
			' Looks the cell up by column position, so an index of 2 gives the third column.
			Return rowView.Item(index)
		End If
	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class
