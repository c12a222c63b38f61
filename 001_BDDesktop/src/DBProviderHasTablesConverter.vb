Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Tells WPF tooling that this converter turns a provider-name string into a Visibility value.
''' </summary>
<ValueConversion(GetType(String), GetType(Visibility))>
Public Class DBProviderHasTablesConverter
    Implements IValueConverter

    ''' <summary>
    ''' Reads the bound value through CStr and compares it against exactly two provider names to
    ''' decide the element's Visibility.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The two flat-file providers hide the element. Any other name, including Nothing, shows
        ' it.
        Return IIf(CStr(value) = "CSV File" OrElse CStr(value) = "Tab-delimited File", System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
    End Function
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' No Visibility is ever turned back into a provider name, so bindings with this converter
        ' only work one way.
        Return Nothing
    End Function
End Class
