' Extends Grid with an IsFront dependency property, defaulting to True, so bindings, triggers and
' converters can tell a front-side item from a back-side one.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class AlbumItem
    Inherits Grid

    Public Shared ReadOnly IsFrontProperty As DependencyProperty = DependencyProperty.Register("IsFront", GetType(Boolean),
    GetType(AlbumItem), New PropertyMetadata(True))

    Public Property IsFront() As Boolean
        Get
            Return CBool(GetValue(IsFrontProperty))
        End Get
        Set(ByVal Value As Boolean)
            Me.SetValue(IsFrontProperty, Value)
        End Set
    End Property
End Class
