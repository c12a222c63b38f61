' Maps a value from 0 to 1 onto a quarter circle and moves a thumb along it, from the top of the
' arc at 0 to its left end at 1. Setting Value from outside places the thumb through the change
' callback. Dragging works the other way: the pointer angle is clamped to the arc, the thumb is
' placed, and Value is written back. ValueChanged is raised only while dragging.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System

Partial Public Class ArcSlider
    Inherits System.Windows.Controls.Canvas
    Public Shared ReadOnly BaseColorProperty As DependencyProperty = DependencyProperty.Register("BaseColor", GetType(Color), GetType(ArcSlider), New PropertyMetadata(Colors.Red))
    Public Shared ReadOnly ZeroColorProperty As DependencyProperty = DependencyProperty.Register("ZeroColor", GetType(Color), GetType(ArcSlider), New PropertyMetadata(Color.FromArgb(0, 0, 0, 0)))
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(ArcSlider), New PropertyMetadata(0.5, AddressOf ValuePropertyChanged, AddressOf CoerceValueHandler))
    Public Event ValueChanged As Action(Of Double)
    ''' <summary>
    ''' Radius of the arc in canvas units. _Center is computed from it when the fields initialize,
    ''' so a later change to _Radius would not move the center.
    ''' </summary>
    Private _Radius As Double = 110
    Private _Center As New Point(_Radius, _Radius)
    ''' <summary>
    ''' True only while Thumb_DragDelta writes Value, so ValuePropertyChanged leaves the thumb where
    ''' the drag already put it.
    ''' </summary>
    Private _ValueSetInternally As Boolean = False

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

#Region "Dependency Property ZeroColor"
    Public Property ZeroColor As Color
        Get
            Return GetValue(ZeroColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(ZeroColorProperty, value)
        End Set
    End Property
#End Region

#Region "Dependency Property Value"
    Public Property Value As Double
        Get
            Return DirectCast(GetValue(ValueProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF calls this only when the effective value changes, so the default of 0.5 by itself does
    ''' not place the thumb.
    ''' </summary>
    Private Shared Sub ValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim sender As ArcSlider = d
        If sender._ValueSetInternally Then Return

        ' Value 1 gives -π, the left end at point (0,110). Value 0 gives -π/2, the top at (110,0).
        ' Value 0.5 gives -3π/4. The y axis grows downward, so negative angles lie above the
        ' center.
        Dim ThumbAngle As Double = -Math.PI + (1 - CDbl(e.NewValue)) * (Math.PI / 2)
        Dim ThumbPosition As New Point(sender._Center.X + sender._Radius * Math.Cos(ThumbAngle), sender._Center.Y + sender._Radius * Math.Sin(ThumbAngle))
        Canvas.SetLeft(sender.MyThumb, ThumbPosition.X)
        Canvas.SetTop(sender.MyThumb, ThumbPosition.Y)
    End Sub

    ''' <summary>
    ''' Clamps to [0, 1] and snaps anything within 0.001 of an end to that end. For example, 0.9995
    ''' becomes 1.0, 0.0005 becomes 0.0, and -0.2 becomes 0.0.
    ''' </summary>
    Private Shared Function CoerceValueHandler(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        ' Method of CoerceValueCallback delegate.
        If CDbl(baseValue) < 0.001 Then
            Return 0.0
        ElseIf CDbl(baseValue) >= 0.999 Then
            Return 1.0
        Else
            Return baseValue
        End If
    End Function
#End Region

#Region "Dependency Property Channel"
    Public Shared ReadOnly ChannelProperty As DependencyProperty = DependencyProperty.Register("Channel", GetType(ColorChannel), GetType(ArcSlider), New PropertyMetadata(ColorChannel.Value))
    Public Property Channel As ColorChannel
        Get
            Return GetValue(ChannelProperty)
        End Get
        Set(ByVal value As ColorChannel)
            SetValue(ChannelProperty, value)
        End Set
    End Property


#End Region

#Region "Dragging"
    Private Sub Thumb_DragDelta(sender As Object, e As DragDeltaEventArgs)
        Dim Thumb As Thumb = sender
        ' Takes the pointer position relative to the thumb and converts it into this canvas's
        ' coordinates, so it can be measured against _Center.
        Dim ThumbPosition As Point = Thumb.TranslatePoint(Mouse.GetPosition(Thumb), Me)

        Dim ThumbAngle As Double = Math.Atan2(ThumbPosition.Y - _Center.Y, ThumbPosition.X - _Center.X)

        ' Pointer angles in (π/4, π] pin to the left end, and angles in [-π/2, π/4) pin to the top
        ' end.
        If ThumbAngle > 0.25 * Math.PI AndAlso ThumbAngle <= Math.PI OrElse ThumbAngle > -Math.PI AndAlso ThumbAngle < -Math.PI Then
            ThumbAngle = -Math.PI
        ElseIf ThumbAngle >= -0.5 * Math.PI AndAlso ThumbAngle < 0.25 * Math.PI OrElse ThumbAngle < -0.5 * Math.PI AndAlso ThumbAngle > -0.5 * Math.PI Then
            ThumbAngle = -0.5 * Math.PI
        End If

        ' Places the thumb on the circle at the clamped angle, so it stays on the arc however far
        ' the pointer moves off it.
        ThumbPosition = New Point(_Center.X + _Radius * Math.Cos(ThumbAngle), _Center.Y + _Radius * Math.Sin(ThumbAngle))
        Canvas.SetLeft(Thumb, ThumbPosition.X)
        Canvas.SetTop(Thumb, ThumbPosition.Y)

        _ValueSetInternally = True
        ' Inverse of the mapping in ValuePropertyChanged: -π gives 1, -π/2 gives 0, and -3π/4
        ' gives 1 - 0.5 = 0.5. The result still passes through CoerceValueHandler.
        Value = 1 - Math.Abs((ThumbAngle + Math.PI) / (Math.PI / 2))
        _ValueSetInternally = False

        ' Raised on every drag step, even when Value did not change, and carries the coerced value
        ' read back from the property.
        RaiseEvent ValueChanged(Value)
    End Sub

#End Region

End Class
