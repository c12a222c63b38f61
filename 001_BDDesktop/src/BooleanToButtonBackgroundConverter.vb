' Colors a button sky blue when its two bound values are the very same Layer instance, and
' otherwise returns the default Background from Control's metadata; converting back gives Nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports BridaTor

Public Class BooleanToButtonBackgroundConverter : Implements IMultiValueConverter
    Public Function Convert(value() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' An unset first binding gives Nothing rather than an exception; any other count or type
        ' of values throws.
        If value(0) Is DependencyProperty.UnsetValue Then Return Nothing
        If value.Length = 2 AndAlso TypeOf value(0) Is VM.Layer AndAlso TypeOf value(1) Is VM.Layer Then
            ' The comparison is by reference, so two distinct Layer objects with equal contents
            ' still get the default background.
            Return If(value(0) Is value(1), Brushes.SkyBlue, Control.BackgroundProperty.DefaultMetadata.DefaultValue)
        Else
            Throw New InvalidCastException("value(0) And value(1) must be Of type Layer")
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
