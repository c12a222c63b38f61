' Chooses which child collection of a ReadonlyDrawingVM to show. values(0) is the IsFront flag and
' values(1) is the drawing; True gives FrontChildren and False gives BackChildren.
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Data

Public Class FrontBackChildrenConverter
	Implements IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

		' If any value is Nothing or unset, the result is Nothing, which leaves the bound list
		' empty. Extra values beyond the second are checked here but never used.
		If values Is Nothing OrElse values.Length = 0 OrElse values.Any(Function(v) v Is Nothing OrElse v Is DependencyProperty.UnsetValue) Then
			Return Nothing
		End If

		' DirectCast needs a boxed Boolean here; another type throws.
		Dim bIsFront As Boolean = DirectCast(values(0), Boolean)
		Dim drawing As BridaTor.VM.ReadonlyDrawingVM = TryCast(values(1), BridaTor.VM.ReadonlyDrawingVM)

		' A second value of any type other than ReadonlyDrawingVM also gives Nothing.
		If drawing Is Nothing Then
			Return Nothing
		End If

		If Not bIsFront Then
			Return drawing.BackChildren
		Else
			Return drawing.FrontChildren
		End If

	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class
