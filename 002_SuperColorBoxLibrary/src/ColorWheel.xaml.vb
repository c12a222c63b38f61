Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ColorWheel
    Inherits Grid

    ' Constant.
    Public Const HSV_INNER_RADIUS As Double = 0.2

    ''' <summary>
    ''' The wheel is 180 across with its center at (90, 90), and the inner radius is 90 * 0.2 = 18.
    ''' </summary>
    Public ReadOnly _OuterRadius As Double = 90
    Public ReadOnly _InnerRadius As Double = _OuterRadius * HSV_INNER_RADIUS
    Public ReadOnly _Center As New Point(_OuterRadius, _OuterRadius)

    Public Sub New()
        InitializeComponent()
        WheelEllipse.Fill = New ImageBrush(WheelBitmap())
    End Sub

    ''' <summary>
    ''' Paints every pixel of the wheel with the colour PointToColor gives its centre at full value,
    ''' so the wheel shows exactly what a click on it picks.
    ''' </summary>
    Private Function WheelBitmap() As Imaging.BitmapSource
        Dim size = CInt(_OuterRadius * 2)
        Dim pixels(size * size * 4 - 1) As Byte
        For y = 0 To size - 1
            For x = 0 To size - 1
                Dim c = PointToColor(New Point(x + 0.5, y + 0.5), 1.0)
                Dim i = (y * size + x) * 4
                ' Bgra32 order; Transparent leaves the hole and the corners clear.
                pixels(i) = c.B : pixels(i + 1) = c.G : pixels(i + 2) = c.R : pixels(i + 3) = c.A
            Next
        Next
        Dim bmp = Imaging.BitmapSource.Create(size, size, 96, 96, PixelFormats.Bgra32, Nothing, pixels, size * 4)
        bmp.Freeze()
        Return bmp
    End Function

    Public Function PointToColor(p As Point, value As Double) As Color
        Dim distFromCenter = HelperFunctions.Distance(_Center, p)

        ' Only the ring strictly between radius 18 and 90 yields a color; the hole and the area
        ' outside return Transparent. Saturation runs from 0 at the inner edge to 1 at the outer
        ' edge, so a distance of 54 gives 0.5.
        If (distFromCenter > _InnerRadius) AndAlso (distFromCenter < _OuterRadius) Then

            ' Find hue from angle between X-axis and pointer.
            Dim hue = HelperFunctions.AngleBetween(p, _Center)

            ' Find saturation from distance.
            Dim saturation = (distFromCenter - _InnerRadius) / (_OuterRadius - _InnerRadius)

            Return HelperFunctions.ColorFromHSV(hue, saturation, value)
        End If

        Return Colors.Transparent
    End Function

    Public Function ColorToPoint(targetColor As Color, offset As Double) As Point
        ' Calculate the X and Y center coordinates
        Dim hsv = HelperFunctions.ColorToHSV(HelperFunctions.WPFColorToSysDrawingColor(targetColor))

        Dim diff = _OuterRadius - _InnerRadius

        ' Hue in degrees is converted to radians, and saturation maps back to a radius on the
        ' ring, so 0.5 gives 54. Brightness does not affect the position.
        Dim xOffset = System.Math.Cos(hsv.Item1 * System.Math.PI / 180) * (hsv.Item2 * diff + _InnerRadius) + offset
        Dim yOffset = System.Math.Sin(hsv.Item1 * System.Math.PI / 180) * (hsv.Item2 * diff + _InnerRadius) + offset

        Return New Point(_OuterRadius + xOffset, _OuterRadius + yOffset)
    End Function

End Class
