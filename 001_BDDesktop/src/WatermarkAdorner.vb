' An adorner that draws a half-transparent watermark over a control. Its only visual child is a
' ContentPresenter holding the watermark content. The presenter is offset by the control's left
' and top margin plus padding, centred for items controls other than combo boxes, and sized to the
' control's rendered size. It ignores hit testing, so input passes to the control underneath, and
' it is hidden whenever the control is hidden.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Data

Class WatermarkAdorner
    Inherits Adorner

    Private ReadOnly contentPresenter As ContentPresenter

    Public Sub New(adornedElement As UIElement, ByVal watermark As Object)

        MyBase.New(adornedElement)
        Me.IsHitTestVisible = False

        Me.contentPresenter = New ContentPresenter()
        Me.contentPresenter.Content = watermark
        Me.contentPresenter.Opacity = 0.5
        ' Example: a left margin of 2 and a left padding of 3 place the watermark 5 units in from
        ' the left edge.
        Me.contentPresenter.Margin = New Thickness(Me.Control.Margin.Left + Me.Control.Padding.Left,
                                                    Me.Control.Margin.Top + Me.Control.Padding.Top, 0, 0)

        If TypeOf Me.Control Is ItemsControl AndAlso Not TypeOf Me.Control Is ComboBox Then
            contentPresenter.VerticalAlignment = VerticalAlignment.Center
            contentPresenter.HorizontalAlignment = HorizontalAlignment.Center
        End If

        ' Hide the control adorner when the adorned element is hidden.
        Dim binding As New Binding("IsVisible")
        binding.Source = adornedElement
        binding.Converter = New BooleanToVisibilityConverter()
        Me.SetBinding(UIElement.VisibilityProperty, binding)

    End Sub

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return 1
        End Get
    End Property

    Private ReadOnly Property Control As Control
        Get
            ' The adorned element must be a Control, or this cast throws when the constructor
            ' reads margins and padding.
            Return CType(Me.AdornedElement, Control)
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        ' The index is ignored because the presenter is the single child.
        Return Me.contentPresenter
    End Function

    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        ' Measures against the control's current rendered size instead of the given constraint, so
        ' the adorner always covers the control.
        Me.contentPresenter.Measure(Me.Control.RenderSize)
        Return Me.Control.RenderSize
    End Function

    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        Me.contentPresenter.Arrange(New Rect(finalSize))
        Return finalSize
    End Function

End Class
