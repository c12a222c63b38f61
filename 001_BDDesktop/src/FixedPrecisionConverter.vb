' Formats a point or size pair as "a, b" with 1 to 4 decimal places chosen by the converter
' parameter, and accepts Point, PointClass, Size and VM.SizeClass. Converting back multiplies a
' number by 96 rather than parsing the text.
Imports System.Windows
Imports System.Windows.Data
Imports BridaTor

Public Class FixedPrecisionConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The parameter must be a number from 1 to 4; anything else throws before the value is
        ' looked at.
        If Not IsNumeric(parameter) OrElse CInt(parameter) < 1 Or CInt(parameter) > 4 Then
            Throw New ArgumentException("Parameter must be an integer between 1 and 4.")
        End If

        ' Parameter 2 builds the format "0.00", so Point(1.5, 2) becomes "1.50, 2.00"; ToString
        ' uses the current culture's decimal separator.
        Dim precision = "0." & New String("0", CInt(parameter))
        If TypeOf value Is Point Then
            With DirectCast(value, Point)
                Return .X.ToString(precision) & ", " & .Y.ToString(precision)
            End With
        ElseIf TypeOf value Is PointClass Then
            With DirectCast(value, PointClass)
                Return .X.ToString(precision) & ", " & .Y.ToString(precision)
            End With
        ElseIf TypeOf value Is Size Then
            With DirectCast(value, Size)
                Return .Width.ToString(precision) & ", " & .Height.ToString(precision)
            End With
        ElseIf TypeOf value Is VM.SizeClass Then
            With DirectCast(value, VM.SizeClass)
                Return .Width.ToString(precision) & ", " & .Height.ToString(precision)
            End With
        End If

        ' Any other value type, including Nothing, reaches this throw.
        Throw New ArgumentException("Argument must be of type Point or Size.")
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not IsNumeric(value) Then Throw New ArgumentException("value must be numeric")
        ' For example, 1.5 gives 144; a non-numeric value throws.
        Return CDbl(value) * 96.0
    End Function
End Class
