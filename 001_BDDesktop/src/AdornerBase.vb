' Shows a half-opaque copy of a visual in the container's adorner layer. The constructor paints a
' Rectangle of the given size with a VisualBrush of the visual, keeps the transform and pivot for
' subclasses, and adds the adorner to the layer at once. Subclasses place the ghost by overriding
' GetDesiredTransform, and Destroy takes it out of the layer again.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

' Base for adorners that draw a translucent copy of a visual.
Public MustInherit Class AdornerBase
    Inherits Adorner

    Protected _Ghost As System.Windows.Shapes.Rectangle
    Protected _adornerLayer As AdornerLayer
    Protected _Transform As TransformGroup
    Protected _Pivot As Point

    Public Sub New(ByVal container As FrameworkElement, ByVal visual As FrameworkElement, ByVal sz As Size, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double, Optional ByVal stretchMode As Stretch = Stretch.Fill)
        MyBase.New(container)

        ' Precondition: the container must have an adorner layer above it, because the result is
        ' used directly below.
        _adornerLayer = AdornerLayer.GetAdornerLayer(container)

        Dim lt As New TransformGroup
        lt.Children.Add(New ScaleTransform(zoom, zoom))
        ' This replaces the whole layer's RenderTransform, so every adorner in that layer is
        ' scaled by zoom; for example, a zoom of 2 doubles the ghost's drawn size.
        _adornerLayer.RenderTransform = lt

        Me.RenderTransformOrigin = New Point(0.5, 0.5)

        _Transform = transform
        _Pivot = pivot

        Dim brush As New VisualBrush(visual) With {.Stretch = stretchMode}
        _Ghost = New System.Windows.Shapes.Rectangle With {.Fill = brush, .Width = sz.Width, .Height = sz.Height, .Opacity = 0.5}

        _adornerLayer.Add(Me)
    End Sub

    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        _Ghost.Measure(constraint)
        Return _Ghost.DesiredSize
    End Function

    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        _Ghost.Arrange(New Rect(finalSize))
        Return finalSize
    End Function

    ''' <summary>
    ''' The ghost is the only visual child, which matches the count of 1 below.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return _Ghost
    End Function

    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return 1
        End Get
    End Property

    Public Sub Destroy()
        _adornerLayer.Remove(Me)
    End Sub

End Class
