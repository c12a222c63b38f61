' Shows an element only when the bound object fits the Type given as the converter parameter; it
' is one-way because converting back throws.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Object), GetType(Visibility))>
Public Class InstanceTypeToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If parameter Is Nothing Then
            ' With no parameter the test becomes a null check: the element is visible only when
            ' the value is Nothing.
            If value Is Nothing Then Return Visibility.Visible
            Return Visibility.Collapsed
        End If
        If value Is Nothing Then Return Visibility.Collapsed
        ' IsAssignableFrom makes derived types and interface implementations count too; the
        ' parameter must be a Type object.
        Return If(CType(parameter, Type).IsAssignableFrom(value.GetType()), Visibility.Visible, Visibility.Collapsed)
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
