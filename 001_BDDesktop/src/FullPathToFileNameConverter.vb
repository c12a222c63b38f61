' Shows only the file name part of a path, so "docs\plan.txt" becomes "plan.txt". It is one-way
' because converting back always throws.
Imports System.IO
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(String))>
Public Class FullPathToFileNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Nothing, empty and all-blank strings give Nothing instead of an empty name.
        If value Is Nothing OrElse CStr(value).Trim = "" Then
            Return Nothing
        Else
            Return System.IO.Path.GetFileName(CStr(value))
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert file name to full path.")
    End Function
End Class
