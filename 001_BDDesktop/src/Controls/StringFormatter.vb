' Multi-binding converter that formats a Double with a format string, returning Nothing until both
' inputs are available; converting back is not supported.
Imports System.Windows
Imports System.Windows.Data

Namespace Controls
Public Class StringFormatter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        If values(0) Is Nothing OrElse values(1) Is Nothing OrElse values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue Then
            Return Nothing
        End If
        ' values(0) must be a boxed Double or the cast throws; e.g. 3.14159 with "F2" gives "3.14"
        ' in the current thread culture, since the culture argument is ignored.
        Return DirectCast(values(0), Double).ToString(CType(values(1), String))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
End Namespace
