' Converts a Double through the main view model's ToUnits for display and parses edited text back
' through its FromUnits. Every failure in either direction yields 0 instead of an exception.
Imports System.Windows.Data
Imports BridaTor

<ValueConversion(GetType(Double), GetType(Double))>
Public Class DIUToSelectedUnitConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' The value is converted to a String just for this test, so Nothing and an empty
            ' string both show as 0.
            If String.IsNullOrEmpty(value) Then
                Convert = 0
            Else
                ' DirectCast needs a boxed Double. Any other type throws and falls to the Catch,
                ' which yields 0, breaking into a debugger only when one is attached.
                Convert = VM.ViewModelLocator.Main.ToUnits(DirectCast(value, Double))
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
            Convert = 0
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Dim strValue = CStr(value)
            ' Empty text and a lone "." or "-", as left partway through typing a number, give 0 so
            ' editing does not fail mid-entry.
            If String.IsNullOrEmpty(strValue) OrElse strValue = "." OrElse strValue = "-" Then
                ConvertBack = 0
            Else
                ' Text that Double.Parse rejects, such as "12a", lands in the Catch and also gives
                ' 0.
                ConvertBack = VM.ViewModelLocator.Main.FromUnits(Double.Parse(strValue))
            End If
        Catch ex As Exception
            ConvertBack = 0
        End Try
    End Function
End Class
