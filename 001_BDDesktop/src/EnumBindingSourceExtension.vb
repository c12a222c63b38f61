' Supplies every value of an enum type to XAML, typically as an items source. The EnumType setter
' validates the type, and ProvideValue reads it back, unwraps a nullable enum and returns its
' values with one extra leading element.
Imports System.Windows.Markup

Public Class EnumBindingSourceExtension
    Inherits MarkupExtension

    Private _enumType As Type
    Public Property EnumType() As Type
        Get
            Return Me._enumType
        End Get
        Set(value As Type)
            If value IsNot Me._enumType Then
                If value IsNot Nothing Then
                    ' Nullable.GetUnderlyingType gives Nothing for a non-nullable type, so a plain
                    ' enum is checked as itself; setting Nothing skips the check.
                    Dim actualEnumType As Type = Nullable.GetUnderlyingType(value)
                    If actualEnumType Is Nothing Then
                        actualEnumType = value
                    End If
                    If Not actualEnumType.IsEnum Then Throw New ArgumentException("Type must be for an Enum.")
                End If

                Me._enumType = value
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(enumType As Type)
        Me.EnumType = enumType
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        If Me._enumType Is Nothing Then Throw New InvalidOperationException("The EnumType must be specified.")

        Dim actualEnumType As Type = Nullable.GetUnderlyingType(Me._enumType)
        If actualEnumType Is Nothing Then
            actualEnumType = Me._enumType
        End If
        Dim enumValues = [Enum].GetValues(actualEnumType)

        If actualEnumType Is Me._enumType Then
            Return enumValues
        End If

        ' For a nullable enum with three members the array gets four slots; copying from index 1
        ' leaves slot 0 at the enum's zero value.
        Dim tempArray As Array = Array.CreateInstance(actualEnumType, enumValues.Length + 1)
        enumValues.CopyTo(tempArray, 1)
        Return tempArray
    End Function
End Class
