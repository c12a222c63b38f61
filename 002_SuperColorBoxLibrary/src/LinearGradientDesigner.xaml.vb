' Edits a LinearGradientBrush through a ListBox whose items are treated as the brush's
' GradientStop objects. Setting Brush copies its StartPoint and EndPoint into PointClass
' dependency properties, and their change handlers write any later edits back into the brush.
' Thumb drags convert pixel movement into fractions of the control's size, update an endpoint or a
' stop offset, then raise BrushChanged. Clicking a stop selects it and loads its color into
' SelectedGradientStopColor, whose handler pushes later color edits into that stop.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class LinearGradientDesigner
    Inherits ListBox
    ''' <summary>
    ''' The default is Nothing, so the constructor must supply a brush before the endpoint handlers
    ''' can write into one.
    ''' </summary>
    Public Shared ReadOnly BrushProperty As DependencyProperty =
        DependencyProperty.Register(
            "Brush",
            GetType(LinearGradientBrush),
            GetType(LinearGradientDesigner),
            New PropertyMetadata(Nothing, AddressOf BrushChangedHandler)
        )
    Public Shared ReadOnly StartPointProperty As DependencyProperty =
        DependencyProperty.Register(
            "StartPoint",
            GetType(PointClass),
            GetType(LinearGradientDesigner),
            New PropertyMetadata(Nothing, AddressOf StartPointChangedHandler)
        )
    Public Shared ReadOnly EndPointProperty As DependencyProperty =
        DependencyProperty.Register(
            "EndPoint",
            GetType(PointClass),
            GetType(LinearGradientDesigner),
            New PropertyMetadata(Nothing, AddressOf EndPointChangedHandler)
        )
    Public Shared ReadOnly SelectedGradientStopColorProperty As DependencyProperty =
        DependencyProperty.Register(
            "SelectedGradientStopColor",
            GetType(Media.Color),
            GetType(LinearGradientDesigner),
            New PropertyMetadata(Media.Colors.Red, AddressOf SelectedGradientStopColorChangedHandler)
        )

    ''' <summary>
    ''' Raised after every thumb drag and every add or remove, so listeners can re-read Brush.
    ''' </summary>
    Public Event BrushChanged As Action
    Public Event SelectedGradientStopChanged As Action

    ''' <summary>
    ''' Creates a new instance of LinearGradientDesigner.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Angle 0 gives a horizontal brush from (0,0) to (1,0). Setting it fires
        ' BrushChangedHandler, which seeds StartPoint and EndPoint from it. SetCurrentValue
        ' changes the value without replacing a binding a consumer may have set on Brush.
        SetCurrentValue(BrushProperty, New LinearGradientBrush(Colors.Red, Colors.White, 0))
    End Sub

    Public Property Brush As LinearGradientBrush
        Get
            Return CType(GetValue(BrushProperty), LinearGradientBrush)
        End Get
        Set(value As LinearGradientBrush)
            SetValue(BrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Executes when the Brush dependency property is 
    ''' changed to a different value.
    ''' </summary>
    Private Shared Sub BrushChangedHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' A Nothing brush leaves StartPoint and EndPoint at their previous values.
        If e.NewValue IsNot Nothing Then
            Dim ColorDesigner As LinearGradientDesigner = CType(d, LinearGradientDesigner)
            ColorDesigner.SetCurrentValue(StartPointProperty, PointClass.FromPoint(CType(e.NewValue, LinearGradientBrush).StartPoint))
            ColorDesigner.SetCurrentValue(EndPointProperty, PointClass.FromPoint(CType(e.NewValue, LinearGradientBrush).EndPoint))
        End If
    End Sub

    Public Property StartPoint As PointClass
        Get
            Return CType(GetValue(StartPointProperty), PointClass)
        End Get
        Set(value As PointClass)
            SetValue(StartPointProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the new point straight into the current brush object, so an existing brush is mutated
    ''' rather than replaced.
    ''' </summary>
    Private Shared Sub StartPointChangedHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ColorDesigner As LinearGradientDesigner = CType(d, LinearGradientDesigner)
        If ColorDesigner.Brush IsNot Nothing Then
            ColorDesigner.Brush.StartPoint = CType(e.NewValue, PointClass).ToPoint()
        End If
    End Sub

    Public Property EndPoint As PointClass
        Get
            Return CType(GetValue(EndPointProperty), PointClass)
        End Get
        Set(value As PointClass)
            SetValue(EndPointProperty, value)
        End Set
    End Property

    Private Shared Sub EndPointChangedHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ColorDesigner As LinearGradientDesigner = CType(d, LinearGradientDesigner)
        If ColorDesigner.Brush IsNot Nothing Then
            ColorDesigner.Brush.EndPoint = CType(e.NewValue, PointClass).ToPoint()
        End If
    End Sub

    Public Property SelectedGradientStopColor As System.Windows.Media.Color
        Get
            Return CType(GetValue(SelectedGradientStopColorProperty), Media.Color)
        End Get
        Set(value As System.Windows.Media.Color)
            SetValue(SelectedGradientStopColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The selected item is cast to GradientStop and recolored in place, so the visible gradient
    ''' changes without assigning a new brush.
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
            ' Selects the first stop once the template exists, so the color editor has a target
            ' from the start.
            Me.SelectedIndex = 0 ' Makes that the first gradient stop is selected.
        End If
    End Sub

    Private Sub GradientThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        Dim CurrentThumb As Primitives.Thumb = CType(sender, Primitives.Thumb)
        Dim CurrentGradientStop As GradientStop = CType(CurrentThumb.DataContext, GradientStop)
        ' Pixel deltas become fractions of the control's size; for example, a 20-pixel move on a
        ' 200-pixel-wide control gives dpx = 0.1.
        Dim dpx = e.HorizontalChange / ActualWidth ' The change in the X-direction.
        Dim dpy = e.VerticalChange / ActualHeight ' The change in the Y-direction.
        Dim gradientAngle = HelperFunctions.RadiansAngleBetween(StartPoint.ToPoint(), EndPoint.ToPoint())

        ' Projects the drag onto the gradient direction. With StartPoint (0,0) and EndPoint (1,0),
        ' the angle is 0, so dp = dpx = 0.1. For a vertical gradient, only vertical movement
        ' counts.
        Dim dp As Double = Math.Cos(gradientAngle) * dpx + Math.Sin(gradientAngle) * dpy

        ' Keeps the offset within 0 to 1. For example, offset 0.95 with dp 0.1 is clamped to 1
        ' instead of becoming 1.05.
        If (CurrentGradientStop.Offset + dp < 0) Then
            CurrentGradientStop.Offset = 0
        ElseIf (CurrentGradientStop.Offset + dp > 1) Then
            CurrentGradientStop.Offset = 1
        Else
            CurrentGradientStop.Offset += dp
        End If

        RaiseEvent BrushChanged()
    End Sub

    Private Sub StartThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' StartPoint X is limited to the left half (0 to 0.5) and EndPoint X to the right half, so
        ' the start never passes the end horizontally. Assigning through the property fires
        ' StartPointChangedHandler, which updates the brush.
        Dim x As Double = Math.Max(0, Math.Min(0.5, StartPoint.X + e.HorizontalChange / ActualWidth))
        Dim y As Double = Math.Max(0, Math.Min(1, StartPoint.Y + e.VerticalChange / ActualHeight))
        StartPoint = New PointClass(x, y)

        RaiseEvent BrushChanged()
    End Sub

    Private Sub EndThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' Mirror of the start thumb: X is held between 0.5 and 1 and Y between 0 and 1.
        Dim x As Double = Math.Max(0.5, Math.Min(1, EndPoint.X + e.HorizontalChange / ActualWidth))
        Dim y As Double = Math.Max(0, Math.Min(1, EndPoint.Y + e.VerticalChange / ActualHeight))
        EndPoint = New PointClass(x, y)

        RaiseEvent BrushChanged()
    End Sub

    Private Sub GradientStopEllipse_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Walks up the visual tree from the clicked ellipse to the ListBoxItem that holds it.
        Dim ListBoxItemControl As ListBoxItem = HelperFunctions.FindParent(Of ListBoxItem)(CType(e.Source, Shapes.Ellipse))
        ListBoxItemControl.IsSelected = True
        If ListBoxItemControl.DataContext IsNot Nothing AndAlso ListBoxItemControl.DataContext.ToString() <> "{DisconnectedItem}" Then
            ' I put these lines inside the if statement, because
            ' when the gradient is initially created the data context is shortly DisconnectedItem.
            SetCurrentValue(SelectedGradientStopColorProperty, CType(ListBoxItemControl.DataContext, GradientStop).Color)
            RaiseEvent SelectedGradientStopChanged()
        End If
    End Sub

    Private Sub AddGradientStop_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Adds a new GradientStop to the list.
        If Brush IsNot Nothing Then
            ' New stops are white and start at the middle, offset 0.5. Selecting the last index
            ' assumes the new stop appears last in Items.
            Brush.GradientStops.Add(New GradientStop(Media.Colors.White, 0.5))
            Me.SelectedIndex = Me.Items.Count - 1
            SetCurrentValue(SelectedGradientStopColorProperty, Media.Colors.White)
            ' Rebuilds the item containers so the added stop gets its own thumb.
            Me.Items.Refresh()
        End If
        ' Raised even when Brush is Nothing and nothing was added.
        RaiseEvent BrushChanged()
    End Sub

    Private Sub RemoveGradientStop_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Removes the selected GradientStop from the list.
        If Brush IsNot Nothing AndAlso Me.SelectedItem IsNot Nothing Then
            ' Removes by index, which relies on the list order matching the brush's GradientStops
            ' order.
            Brush.GradientStops.RemoveAt(Me.SelectedIndex)
            Me.Items.Refresh()
        End If
        RaiseEvent BrushChanged()
    End Sub
End Class
