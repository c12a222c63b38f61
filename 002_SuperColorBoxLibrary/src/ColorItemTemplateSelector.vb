' Picks a display template per item: a KnownColor gets CustomColorTemplate or KnownColorTemplate
' by its IsCustom flag.
Imports System.Windows

Public Class ColorItemTemplateSelector
    Inherits Controls.DataTemplateSelector

    Public Property KnownColorTemplate As DataTemplate
    Public Property CustomColorTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate

        If TypeOf item Is KnownColor Then
            If DirectCast(item, KnownColor).IsCustom Then
                Return CustomColorTemplate
            Else
                Return KnownColorTemplate
            End If
        Else
            ' Items that are not a KnownColor fall through to the base selector's default choice.
            Return MyBase.SelectTemplate(item, container)
        End If

    End Function

End Class
