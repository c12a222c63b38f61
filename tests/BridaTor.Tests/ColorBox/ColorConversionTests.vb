Imports SuperColorBoxLibrary
Imports Xunit

''' <summary>
''' The colour rules the pickers rest on, through HelperFunctions' conversions that need no WPF type.
''' </summary>
Public Class ColorConversionTests

    ' Hue comes from the sector of the largest channel; the red sector wraps below 0; grey and
    ' black keep hue and saturation 0.
    <Theory>
    <InlineData(255, 128, 0, 30.118, 1.0, 1.0)>
    <InlineData(0, 255, 128, 150.118, 1.0, 1.0)>
    <InlineData(128, 0, 255, 270.118, 1.0, 1.0)>
    <InlineData(255, 0, 255, 300.0, 1.0, 1.0)>
    <InlineData(102, 102, 102, 0.0, 0.0, 0.4)>
    <InlineData(0, 0, 0, 0.0, 0.0, 0.0)>
    Public Sub ColorToHSV_TakesHueFromTheLargestChannel(r As Integer, g As Integer, b As Integer, h As Double, s As Double, v As Double)
        Dim hsv = HelperFunctions.ColorToHSV(System.Drawing.Color.FromArgb(r, g, b))
        Assert.Equal(h, hsv.Item1, 3)
        Assert.Equal(s, hsv.Item2, 3)
        Assert.Equal(v, hsv.Item3, 3)
    End Sub

    ' The value slider is set from GetValue and the wheel radius from the saturation; both must
    ' agree with ColorToHSV, black included.
    <Fact>
    Public Sub GetValueAndGetSaturation_AgreeWithColorToHSV()
        Dim c = System.Drawing.Color.FromArgb(200, 51, 100, 150)
        Dim hsv = HelperFunctions.ColorToHSV(c)
        Assert.Equal(hsv.Item3, HelperFunctions.GetValue(c), 6)
        Assert.Equal(hsv.Item2, HelperFunctions.GetSaturation(c), 6)
        Assert.Equal(0.0, HelperFunctions.GetSaturation(System.Drawing.Color.Black))
    End Sub

    ' K is the smallest of the inverted channels and C, M, Y are scaled by 1 - K; pure black is
    ' (0, 0, 0, 1).
    <Theory>
    <InlineData(255, 128, 0, 0.0, 0.498, 1.0, 0.0)>
    <InlineData(128, 64, 0, 0.0, 0.5, 1.0, 0.498)>
    <InlineData(0, 0, 0, 0.0, 0.0, 0.0, 1.0)>
    Public Sub RGBtoCMYK_TakesBlackFromTheLargestChannel(r As Integer, g As Integer, b As Integer, c As Double, m As Double, y As Double, k As Double)
        Dim cmyk = HelperFunctions.RGBtoCMYK(r, g, b)
        Assert.Equal(c, cmyk.Item1, 3)
        Assert.Equal(m, cmyk.Item2, 3)
        Assert.Equal(y, cmyk.Item3, 3)
        Assert.Equal(k, cmyk.Item4, 3)
    End Sub

    ' The colour wheel takes the hue as AngleBetween(point, centre): red (360) to the right of the
    ' centre and 90 below it; Distance gives the ring radius. The gradient designer's
    ' RadiansAngleBetween is not shifted.
    <Fact>
    Public Sub WheelAngles_PutRedRightAndHue90BelowTheCentre()
        Dim center As New System.Windows.Point(90, 90)
        Assert.Equal(360.0, HelperFunctions.AngleBetween(New System.Windows.Point(150, 90), center), 6)
        Assert.Equal(90.0, HelperFunctions.AngleBetween(New System.Windows.Point(90, 150), center), 6)
        Assert.Equal(50.0, HelperFunctions.Distance(center, New System.Windows.Point(120, 130)), 6)
        Assert.Equal(Math.PI / 2, HelperFunctions.RadiansAngleBetween(center, New System.Windows.Point(90, 150)), 6)
    End Sub

End Class
