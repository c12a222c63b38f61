' Edits one brush that can be solid, linear gradient or radial gradient. Each kind is kept by its
' own editor on tab 0, 1 or 2 of TC, and SCB edits the current color. A SelectedBrush set from
' outside is routed to the matching editor and tab. Switching tabs, editing in SCB or editing a
' gradient designer writes that editor's brush back to SelectedBrush. _BrushUpdatedInternally
' stops these paths from feeding back into each other while one of them runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class SuperBrushBox
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set while a brush or tab change is being passed to the editors, so the tab and designer
    ''' handlers it triggers return at once.
    ''' </summary>
    Private _BrushUpdatedInternally As Boolean = False

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
#Region "SelectedBrush Property"
    Public Shared ReadOnly SelectedBrushProperty As DependencyProperty = DependencyProperty.Register("SelectedBrush", GetType(Brush), GetType(SuperBrushBox), New PropertyMetadata(Brushes.Red, AddressOf SelectedBrushChangedHandler))

    Public Property SelectedBrush As Brush
        Get
            Return GetValue(SelectedBrushProperty)
        End Get
        Set(value As Brush)
            SetValue(SelectedBrushProperty, value)
        End Set
    End Property

    Private Shared Sub SelectedBrushChangedHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender As SuperBrushBox = d
        If sender._BrushUpdatedInternally Then Return

        ' Setting TC.SelectedIndex below raises TabControl_SelectionChanged. Without this flag,
        ' that handler would overwrite SelectedBrush with the brush stored for the tab.
        sender._BrushUpdatedInternally = True

        ' Brushes of any other type, or Nothing, match no branch. SelectedBrush keeps the value,
        ' but the tab and SCB stay as they were.
        If TypeOf e.NewValue Is SolidColorBrush Then
            sender.SolidRectangle.SetCurrentValue(Shape.FillProperty, DirectCast(e.NewValue, SolidColorBrush))
            sender.TC.SelectedIndex = 0
            sender.SCB.SelectedColorWithAlpha = DirectCast(sender.SolidRectangle.Fill, SolidColorBrush).Color
        ElseIf TypeOf e.NewValue Is LinearGradientBrush Then
            sender.LinearRectangle.SetCurrentValue(LinearGradientDesigner.BrushProperty, DirectCast(e.NewValue, LinearGradientBrush))
            sender.TC.SelectedIndex = 1
            sender.SCB.SelectedColorWithAlpha = sender.LinearRectangle.SelectedGradientStopColor
        ElseIf TypeOf e.NewValue Is RadialGradientBrush Then
            sender.RadialRectangle.SetCurrentValue(RadialGradientDesigner.BrushProperty, DirectCast(e.NewValue, RadialGradientBrush))
            sender.TC.SelectedIndex = 2
            sender.SCB.SelectedColorWithAlpha = sender.RadialRectangle.SelectedGradientStopColor
        End If

        sender._BrushUpdatedInternally = False
    End Sub

#End Region

#Region "TC.SelectedIndex changed"
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _BrushUpdatedInternally Then Return

        _BrushUpdatedInternally = True

        Dim TC As TabControl = DirectCast(sender, TabControl)
        If TC.SelectedIndex = 0 Then
            ' Each tab keeps its own brush, so switching back to a tab restores the brush last
            ' edited there. SetCurrentValue leaves any binding on SelectedBrush in place.
            SetCurrentValue(SelectedBrushProperty, SolidRectangle.Fill)
            SCB.SelectedColorWithAlpha = DirectCast(SolidRectangle.Fill, SolidColorBrush).Color
        ElseIf TC.SelectedIndex = 1 Then
            SetCurrentValue(SelectedBrushProperty, LinearRectangle.Brush)
            SCB.SelectedColorWithAlpha = LinearRectangle.SelectedGradientStopColor
        ElseIf TC.SelectedIndex = 2 Then
            SetCurrentValue(SelectedBrushProperty, RadialRectangle.Brush)
            SCB.SelectedColorWithAlpha = RadialRectangle.SelectedGradientStopColor
        End If

        _BrushUpdatedInternally = False
    End Sub

#End Region

    Private Sub SCB_ColorChanged()
        If TC.SelectedIndex = 0 Then
            ' Writes only when the color differs, so a color that SCB reports back after another
            ' handler assigned it leaves the brush unchanged. The solid case assumes the fill is a
            ' SolidColorBrush.
            If DirectCast(SolidRectangle.Fill, SolidColorBrush).Color <> SCB.SelectedColorWithAlpha Then
                ' A new brush replaces the fill rather than the current brush's Color being
                ' changed.
                SolidRectangle.Fill = New SolidColorBrush(SCB.SelectedColorWithAlpha)
                SetCurrentValue(SelectedBrushProperty, SolidRectangle.Fill)
            End If
        ElseIf TC.SelectedIndex = 1 Then
            If LinearRectangle.SelectedGradientStopColor <> SCB.SelectedColorWithAlpha Then
                LinearRectangle.SelectedGradientStopColor = SCB.SelectedColorWithAlpha
                SetCurrentValue(SelectedBrushProperty, LinearRectangle.Brush)
            End If
        ElseIf TC.SelectedIndex = 2 Then
            If RadialRectangle.SelectedGradientStopColor <> SCB.SelectedColorWithAlpha Then
                RadialRectangle.SelectedGradientStopColor = SCB.SelectedColorWithAlpha
                SetCurrentValue(SelectedBrushProperty, RadialRectangle.Brush)
            End If
        End If
    End Sub

    Private Sub LinearRectangle_BrushChanged()
        If _BrushUpdatedInternally Then Return

        ' Publishes edits made in the designer. This is skipped while the flag is set, for example
        ' when SelectedBrushChangedHandler itself hands the brush to the designer.
        SetCurrentValue(SelectedBrushProperty, LinearRectangle.Brush)
    End Sub

    Private Sub LinearRectangle_SelectedGradientStopChanged()
        ' Keeps SCB showing the selected stop's color, so the next SCB edit goes to that stop
        ' through SCB_ColorChanged.
        SCB.SelectedColorWithAlpha = LinearRectangle.SelectedGradientStopColor
    End Sub

    Private Sub RadialRectangle_BrushChanged()
        If _BrushUpdatedInternally Then Return

        SetCurrentValue(SelectedBrushProperty, RadialRectangle.Brush)
    End Sub

    Private Sub RadialRectangle_SelectedGradientStopChanged()
        SCB.SelectedColorWithAlpha = RadialRectangle.SelectedGradientStopColor
    End Sub

End Class
