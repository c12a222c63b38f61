' Adds a FormatString dependency property to a Slider so a display format can be bound to it, with
' an empty string as the default.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
''' <summary>
''' Interaction logic for Slider2.xaml
''' </summary>
Public Class Slider2
    Inherits Slider


    Public Shared ReadOnly FormatStringProperty As DependencyProperty _
        = DependencyProperty.Register("FormatString", GetType(String), GetType(Slider2),
                                      New PropertyMetadata(""))



    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    Public Property FormatString As String
        Get
            ' DirectCast yields Nothing if the property was set to Nothing.
            Return DirectCast(GetValue(FormatStringProperty), String)
        End Get
        Set(value As String)
            SetValue(FormatStringProperty, value)
        End Set
    End Property


End Class
End Namespace
