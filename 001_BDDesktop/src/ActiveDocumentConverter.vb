' Passes a DrawingVM through unchanged in both directions and answers anything else with
' Binding.DoNothing. Through this binding a property is therefore only ever set to a drawing, and
' it keeps its current value when some other object is offered.
Imports System.Windows.Data
Imports BridaTor

<ValueConversion(GetType(VM.DrawingVM), GetType(VM.DrawingVM))>
Public Class ActiveDocumentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is VM.DrawingVM Then Return value
        Return Binding.DoNothing
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is VM.DrawingVM Then Return value
        Return Binding.DoNothing
    End Function
End Class
