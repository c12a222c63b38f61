' Vertical slider whose Value follows the pointer height while the thumb is dragged, from 0 at the
' bottom to 1 at the top. Values are clamped to [0, 1], and ValueChanged fires only from dragging.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System

Partial Public Class TransparencySlider
    Inherits System.Windows.Controls.Canvas
    Public Shared ReadOnly BaseColorProperty As DependencyProperty = DependencyProperty.Register("BaseColor", GetType(Color), GetType(TransparencySlider), New PropertyMetadata(Colors.Red))
    ''' <summary>
    ''' No change callback is registered, so the code here does nothing when Value is set from
    ''' outside.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(TransparencySlider), New PropertyMetadata(0.5, Nothing, AddressOf CoerceValueHandler))
    Public Event ValueChanged As Action(Of Double)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
#Region "Dependency Property BaseColor"
    Public Property BaseColor As Color
        Get
            Return GetValue(BaseColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(BaseColorProperty, value)
        End Set
    End Property
#End Region

#Region "Dependency Property Value"
    Public Property Value As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Function CoerceValueHandler(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        ' Method of CoerceValueCallback delegate.
        If CDbl(baseValue) < 0 Then
            Return 0.0
        ElseIf CDbl(baseValue) > 1 Then
            Return 1.0
        Else
            Return baseValue
        End If
    End Function

#End Region

#Region "Dragging"
    Private Sub Thumb_DragDelta(sender As Object, e As DragDeltaEventArgs)
        Dim Position As Point = System.Windows.Input.Mouse.GetPosition(Me)
        ' With Height 200 and the pointer at y = 50, this gives 150/200 = 0.75. Pointing above the
        ' top gives more than 1 and below the bottom gives less than 0, and the coercion clamps
        ' both.
        Value = (Me.Height - Position.Y) / Me.Height
        ' Carries the clamped value, once per drag step.
        RaiseEvent ValueChanged(Value)
    End Sub

#End Region

End Class
