' Maps a Boolean to one of two configured values of any type, and maps back. NegationConverter
' flips True and False. BooleanToInverseVisibilityConverter turns True into Hidden and False into
' Visible.
Imports System.Windows
Imports System.Windows.Data

' ReSharper disable once CheckNamespace
Public Class BooleanConverter(Of T)
    Implements IValueConverter

    Public Property TrueValue As T
    Public Property FalseValue As T

    Public Sub New(tValue As T, fValue As T)
        TrueValue = tValue
        FalseValue = fValue
    End Sub

    Public Overridable Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a boxed True yields TrueValue; False, Nothing and any non-Boolean all fall to
        ' FalseValue.
        Return If(TypeOf value Is Boolean AndAlso CBool(value), TrueValue, FalseValue)
    End Function
    Public Overridable Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returns True only for a value of type T equal to TrueValue, so for the visibility
        ' subclass Hidden gives True while Visible and Collapsed both give False.
        Return TypeOf value Is T AndAlso EqualityComparer(Of T).Default.Equals(CType(value, T), TrueValue)
    End Function
End Class
Public NotInheritable Class NegationConverter : Inherits BooleanConverter(Of Boolean)
    Public Sub New()
        MyBase.New(False, True)
    End Sub
End Class
Public NotInheritable Class BooleanToInverseVisibilityConverter : Inherits BooleanConverter(Of Visibility)
    Public Sub New()
        MyBase.New(Visibility.Hidden, Visibility.Visible)
    End Sub
End Class
