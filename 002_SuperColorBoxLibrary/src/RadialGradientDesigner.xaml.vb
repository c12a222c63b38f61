Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' The radial twin of LinearGradientDesigner: the stop list with add and remove, a handle for the
''' brush's centre and one each for RadiusX and RadiusY. The handles write into Brush, which must
''' not be frozen.
''' </summary>
Partial Public Class RadialGradientDesigner
    Inherits ListBox

    Public Shared ReadOnly BrushProperty As DependencyProperty =
        DependencyProperty.Register(
            "Brush",
            GetType(RadialGradientBrush),
            GetType(RadialGradientDesigner),
            New PropertyMetadata(Nothing)
        )
    ''' <summary>
    ''' The default Red matches the first stop of the brush created in the constructor.
    ''' </summary>
    Public Shared ReadOnly SelectedGradientStopColorProperty As DependencyProperty =
        DependencyProperty.Register(
            "SelectedGradientStopColor",
            GetType(Media.Color),
            GetType(RadialGradientDesigner),
            New PropertyMetadata(Media.Colors.Red, AddressOf SelectedGradientStopColorChangedHandler)
        )

    ''' <summary>
    ''' Raised only from the mouse handlers below. Setting a property in code does not raise them.
    ''' </summary>
    Public Event BrushChanged As Action
    Public Event SelectedGradientStopChanged As Action

    Public Sub New()
        InitializeComponent()
        SetCurrentValue(BrushProperty, New RadialGradientBrush(Colors.Red, Colors.White))
    End Sub

    Public Property Brush As RadialGradientBrush
        Get
            Return CType(GetValue(BrushProperty), RadialGradientBrush)
        End Get
        Set(value As RadialGradientBrush)
            SetValue(BrushProperty, value)
        End Set
    End Property

    Public Property SelectedGradientStopColor As System.Windows.Media.Color
        Get
            Return CType(GetValue(SelectedGradientStopColorProperty), Media.Color)
        End Get
        Set(value As System.Windows.Media.Color)
            SetValue(SelectedGradientStopColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Writes into the selected GradientStop, which is part of Brush.
    ''' </summary>
    Private Shared Sub SelectedGradientStopColorChangedHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ColorDesigner As ListBox = CType(d, ListBox)
        If ColorDesigner.SelectedItem IsNot Nothing Then
            CType(ColorDesigner.SelectedItem, GradientStop).Color = CType(e.NewValue, Media.Color)
        End If
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        If Me.Items.Count > 0 Then
            Me.SelectedIndex = 0 ' Makes that the first gradient stop is selected.
        End If
    End Sub

    ''' <summary>
    ''' The stops lie along the stop bar, so a horizontal drag of the whole width moves a stop from
    ''' offset 0 to 1.
    ''' </summary>
    Private Sub GradientThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        Dim CurrentGradientStop As GradientStop = CType(CType(sender, Primitives.Thumb).DataContext, GradientStop)
        CurrentGradientStop.Offset = Math.Max(0, Math.Min(1, CurrentGradientStop.Offset + e.HorizontalChange / ActualWidth))
        RaiseEvent BrushChanged()
    End Sub

    ''' <summary>
    ''' Moves the centre within the control, and the gradient origin along with it.
    ''' </summary>
    Private Sub CenterThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If Brush Is Nothing Then Return
        Dim x As Double = Math.Max(0, Math.Min(1, Brush.Center.X + e.HorizontalChange / ActualWidth))
        Dim y As Double = Math.Max(0, Math.Min(1, Brush.Center.Y + e.VerticalChange / ActualHeight))
        Brush.GradientOrigin = New Point(Brush.GradientOrigin.X + x - Brush.Center.X, Brush.GradientOrigin.Y + y - Brush.Center.Y)
        Brush.Center = New Point(x, y)
        RaiseEvent BrushChanged()
    End Sub

    Private Sub RadiusXThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If Brush Is Nothing Then Return
        Brush.RadiusX = Math.Max(0, Math.Min(1, Brush.RadiusX + e.HorizontalChange / ActualWidth))
        RaiseEvent BrushChanged()
    End Sub

    Private Sub RadiusYThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If Brush Is Nothing Then Return
        Brush.RadiusY = Math.Max(0, Math.Min(1, Brush.RadiusY + e.VerticalChange / ActualHeight))
        RaiseEvent BrushChanged()
    End Sub

    Private Sub GradientStopEllipse_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim ListBoxItemControl As ListBoxItem = HelperFunctions.FindParent(Of ListBoxItem)(CType(e.Source, Shapes.Ellipse))
        ' Selection comes first, so the colour below is not written into the previous stop.
        ListBoxItemControl.IsSelected = True
        If ListBoxItemControl.DataContext IsNot Nothing AndAlso ListBoxItemControl.DataContext.ToString() <> "{DisconnectedItem}" Then
            SetCurrentValue(SelectedGradientStopColorProperty, CType(ListBoxItemControl.DataContext, GradientStop).Color)
            RaiseEvent SelectedGradientStopChanged()
        End If
    End Sub

    Private Sub AddGradientStop_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If Brush IsNot Nothing Then
            Brush.GradientStops.Add(New GradientStop(Media.Colors.White, 0.5))
            Me.SelectedIndex = Me.Items.Count - 1
            SetCurrentValue(SelectedGradientStopColorProperty, Media.Colors.White)
            Me.Items.Refresh()
        End If
        RaiseEvent BrushChanged()
    End Sub

    Private Sub RemoveGradientStop_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If Brush IsNot Nothing AndAlso Me.SelectedItem IsNot Nothing Then
            Brush.GradientStops.RemoveAt(Me.SelectedIndex)
            Me.Items.Refresh()
        End If
        RaiseEvent BrushChanged()
    End Sub
End Class
