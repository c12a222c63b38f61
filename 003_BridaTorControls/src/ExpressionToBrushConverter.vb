' Colours an expression indicator orange when the first selected object of the Selection in
' values(0) has an expression binding under the name in values(1). Otherwise it is gray.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ExpressionToBrushConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If (Not values Is Nothing AndAlso
            values.Length = 2 AndAlso
            Not values(0) Is Nothing AndAlso
            Not values(0) Is DependencyProperty.UnsetValue AndAlso
            Not values(1) Is Nothing AndAlso
            Not values(1) Is DependencyProperty.UnsetValue AndAlso
            TypeOf values(0) Is BridaTor.VM.Selection AndAlso
            TypeOf values(1) Is String) Then
			Dim selection As BridaTor.VM.Selection = CType(values(0), BridaTor.VM.Selection)
			' The null-conditional gives Nothing when no object is selected, and that case falls
			' through to gray.
			Dim d As Dictionary(Of String, String) = selection.FirstSelectedObject?.ExpressionBindings
			Dim key As String = DirectCast(values(1), String)
			If d IsNot Nothing AndAlso d.ContainsKey(key) Then
				Return Brushes.Orange
			Else
				Return Brushes.Gray
			End If
		End If

		' A wrong count, an unset value or a mistyped input also gives gray, so the indicator
		' always gets a brush.
		Return Brushes.Gray

	End Function
	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class
