' Derives a variant of a base colour for a binding. The bound values are the colour, a number and
' a ColorChannel. The channel chooses whether HelperFunctions changes the value or the
' transparency.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ColorVariantConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values Is Nothing OrElse values.Length = 0 OrElse values.Any(Function(value) (value Is Nothing) OrElse (value Is DependencyProperty.UnsetValue)) Then
            ' Binding.DoNothing leaves the target's current value in place while any input is
            ' still missing.
            Return Binding.DoNothing
        End If

        ' Only the Value and Transparency channels are handled. Any other channel, or a third
        ' value that is not a ColorChannel, throws.
        If TypeOf values(2) Is ColorChannel Then

            If DirectCast(values(2), ColorChannel) = ColorChannel.Value Then
                ' values(1) goes through CDbl, so any numeric type or numeric string works here.
                Return HelperFunctions.GetValueVariant(DirectCast(values(0), Color), CDbl(values(1)))

            ElseIf DirectCast(values(2), ColorChannel) = ColorChannel.Transparency Then
                Return HelperFunctions.GetTransparencyVariant(DirectCast(values(0), Color), CDbl(values(1)))

            Else
                Throw New ArgumentException("parameter must be Value or Transparency")

            End If

        Else
            Throw New ArgumentException("values(2) must be ColorChannel")

        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
