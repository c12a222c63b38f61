' Returns the runtime Type of the bound object, which is its most derived type rather than the
' declared one. Nothing gives Nothing, and converting back always throws NotSupportedException.
Imports System.Windows.Data

<ValueConversion(GetType(Object), GetType(Type))>
Public Class InstanceTypeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return value.GetType()
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
