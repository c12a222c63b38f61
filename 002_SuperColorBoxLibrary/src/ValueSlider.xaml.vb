' Maps the pointer's vertical position to a Value while the thumb is dragged, from 0 at the bottom
' edge to 1 at the top. Each drag step is reported through ValueChanged, and the coercion keeps
' Value within [0, 1] for any input.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System

Partial Public Class ValueSlider
    Inherits System.Windows.Controls.Canvas
    Public Shared ReadOnly BaseColorProperty As DependencyProperty = DependencyProperty.Register("BaseColor", GetType(Color), GetType(ValueSlider), New PropertyMetadata(Colors.Red))
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(ValueSlider), New PropertyMetadata(0.5, Nothing, AddressOf CoerceValueHandler))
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

    ''' <summary>
    ''' Clamps only, with no snapping near the ends: -0.3 becomes 0.0, 1.4 becomes 1.0, and 0.42
    ''' passes unchanged.
    ''' </summary>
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
        ' Uses the mouse position over the whole canvas rather than the drag offsets. With Height
        ' 300 and y = 225, the value is 75/300 = 0.25.
        Value = (Me.Height - Position.Y) / Me.Height
        RaiseEvent ValueChanged(Value)
    End Sub

#End Region

End Class
