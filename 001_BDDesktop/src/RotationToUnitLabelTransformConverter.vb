' Picks a label angle from a rotation and a base angle given as the parameter. It adds 180 to the
' base angle when their sum, reduced modulo 360, falls above 90 and up to 270; it is one-way.
Imports System.Windows.Data

<ValueConversion(GetType(Integer), GetType(Integer))>
Public Class RotationToUnitLabelTransformConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim rotation As Integer = value
        Dim distance As Integer = parameter
        Dim effectiveAngle As Integer = Math.Abs((rotation + distance) Mod 360)
        ' Rotation 150 with parameter 0 gives 150, inside the band, so the result is 180; rotation
        ' 45 gives 45, so the result stays 0. Abs folds negatives, so -150 also gives 180.
        If effectiveAngle > 90 AndAlso effectiveAngle <= 270 Then
            Return 180 + distance
        Else
            Return distance
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
