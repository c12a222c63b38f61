' Returns a Boolean telling whether the first bound object is the very layer selected in the
' DrawingVM given as the second binding; converting back gives Nothing.
Imports System.Windows
Imports System.Windows.Data
Imports BridaTor

Public Class ReferenceEqualsConverter : Implements IMultiValueConverter
    Public Function Convert(value() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Either binding unset gives Nothing. A Nothing in either slot or a wrong count throws,
        ' and a second value that is not a DrawingVM fails in the cast below.
        If value(0) Is DependencyProperty.UnsetValue OrElse value(1) Is DependencyProperty.UnsetValue Then Return Nothing
        If value.Length = 2 AndAlso value(0) IsNot Nothing AndAlso value(1) IsNot Nothing Then
            Return value(0) Is CType(value(1), VM.DrawingVM).SelectedLayer
        Else
            Throw New InvalidCastException("value(0) And value(1) must Not be null.")
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
