' Paints a layer node red when its two bound values are the same Layer instance and black
' otherwise, by the same rules as BooleanToButtonBackgroundConverter; converting back gives
' Nothing.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports BridaTor

Public Class LayerNodeSelectedConverter : Implements IMultiValueConverter
    Public Function Convert(value() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' An unset first binding gives Nothing; any pair that is not two Layer objects, including
        ' a Nothing in either slot, throws.
        If value(0) Is DependencyProperty.UnsetValue Then Return Nothing
        If value.Length = 2 AndAlso TypeOf value(0) Is VM.Layer AndAlso TypeOf value(1) Is VM.Layer Then
            Return If(value(0) Is value(1), Brushes.Red, Brushes.Black)
        Else
            Throw New InvalidCastException("value(0) And value(1) must be Of type Guid")
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
