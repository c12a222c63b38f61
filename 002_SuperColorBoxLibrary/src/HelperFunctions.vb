Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Shared conversion and geometry helpers. Every member is stateless and works only on its
''' arguments.
''' </summary>
Public Class HelperFunctions
    ''' <summary>
    ''' Convert WPF color to System.Drawing.Color
    ''' </summary>
    ''' <param name="clr">Color you want to convert</param>
    ''' <returns>Converted Color</returns>
    Public Shared Function WPFColorToSysDrawingColor(clr As System.Windows.Media.Color) As System.Drawing.Color
        Return (System.Drawing.Color.FromArgb(clr.A, clr.R, clr.G, clr.B))
    End Function

    ''' <summary>
    ''' Gets hue, saturation, and value of specified color
    ''' </summary>
    ''' <param name="clr">Color</param>
    ''' <returns>hue, saturation, value</returns>
    Public Shared Function ColorToHSV(clr As System.Drawing.Color) As (Double, Double, Double)
        ' Widening to Integer lets differences such as g - b go negative in the hue formulas.
        Dim r = CInt(clr.R), g = CInt(clr.G), b = CInt(clr.B)
        Dim hue As Double, saturation As Double, value As Double, max = Math.Max(r, Math.Max(g, b)), min = Math.Min(r, Math.Min(g, b))

        hue = 0 : saturation = 0 : value = max / 255
        ' Grey keeps hue 0. This also avoids dividing by zero when max = min.
        If (max <> min) Then
            If (max = r) Then
                ' Example: r=255, g=128, b=0 gives 128/255 ≈ 0.502, which times 60 is a hue of
                ' about 30.1.
                hue = CDbl(g - b) / (max - min)
            ElseIf (max = g) Then
                hue = CDbl(2) + CDbl(b - r) / (max - min)
            Else
                hue = CDbl(4) + CDbl(r - g) / (max - min)
            End If
            hue *= 60
        End If
        ' The red sector can come out negative. Magenta (255,0,255) gives -60, which wraps to 300.
        If (hue < 0) Then hue += 360
        ' Black returns 0 instead of dividing by max = 0.
        saturation = If(max = 0, 0, 1 - (1 * min / max))

        Return (hue, saturation, value)
    End Function

    ''' <summary>
    ''' Gets saturation of specified color
    ''' </summary>
    ''' <param name="clr">Color</param>
    ''' <returns>saturation</returns>
    Public Shared Function GetSaturation(clr As System.Drawing.Color) As Double
        Dim r = CInt(clr.R), g = CInt(clr.G), b = CInt(clr.B)
        Dim max = Math.Max(r, Math.Max(g, b)), min = Math.Min(r, Math.Min(g, b))
        Return If(max <> 0, 1 - (1 * min / max), 0)
    End Function

    ''' <summary>
    ''' Gets value of specified color
    ''' </summary>
    ''' <param name="clr">Color</param>
    ''' <returns>value</returns>
    Public Shared Function GetValue(clr As System.Drawing.Color) As Double
        Dim r = CInt(clr.R), g = CInt(clr.G), b = CInt(clr.B)
        Dim max = Math.Max(r, Math.Max(g, b))
        Return max / 255
    End Function

    ''' <summary>
    ''' Generates color from specified hue, saturation, and value
    ''' </summary>
    ''' <param name="alpha">Alpha</param>
    ''' <param name="hue">Hue</param>
    ''' <param name="saturation">Saturation</param>
    ''' <param name="value">Value</param>
    ''' <returns>WPF Color</returns>
    Public Shared Function ColorFromHSV(alpha As Byte, hue As Double, saturation As Double, value As Double) As Media.Color
        ' The hue sector is 0 to 5. Mod 6 maps a hue of 360 back to sector 0.
        Dim hi = Convert.ToInt32(Math.Floor(hue / 60)) Mod 6
        ' This is the position inside the sector, from 0 to 1. A hue of 30 gives hi = 0 and f =
        ' 0.5.
        Dim f = hue / 60 - Math.Floor(hue / 60)

        value = value * 255
        ' Convert.ToByte rounds to the nearest even number and throws OverflowException outside 0
        ' to 255, so saturation and value must stay within 0 to 1.
        Dim v = Convert.ToByte(value)
        Dim p = Convert.ToByte(value * (1 - saturation))
        Dim q = Convert.ToByte(value * (1 - f * saturation))
        Dim t = Convert.ToByte(value * (1 - (1 - f) * saturation))

        ' Example: hue 30, saturation 1, value 1 gives v=255, p=0 and t=127.5, which rounds to
        ' 128. The result is (255,128,0).
        If (hi = 0) Then
            Return Media.Color.FromArgb(alpha, v, t, p)
        ElseIf (hi = 1) Then
            Return Media.Color.FromArgb(alpha, q, v, p)
        ElseIf (hi = 2) Then
            Return Media.Color.FromArgb(alpha, p, v, t)
        ElseIf (hi = 3) Then
            Return Media.Color.FromArgb(alpha, p, q, v)
        ElseIf (hi = 4) Then
            Return Media.Color.FromArgb(alpha, t, p, v)
        Else
            Return Media.Color.FromArgb(alpha, v, p, q)
        End If
    End Function

    ''' <summary>
    ''' Same as above, but the result is always fully opaque.
    ''' </summary>
    Public Shared Function ColorFromHSV(hue As Double, saturation As Double, value As Double) As Media.Color
        Return ColorFromHSV(255, hue, saturation, value)
    End Function

    ''' <summary>
    ''' Gets specified color, with specified value
    ''' </summary>
    ''' <param name="clr">Base color</param>
    ''' <param name="value">Value of new color</param>
    ''' <returns>WPF Color</returns>
    Public Shared Function GetValueVariant(clr As Media.Color, value As Double) As Media.Color
        ' The alpha of clr is not carried over. The result always has alpha 255.
        Dim hsv = ColorToHSV(WPFColorToSysDrawingColor(clr))
        Return ColorFromHSV(hsv.Item1, hsv.Item2, value)
    End Function

    Public Shared Function GetTransparencyVariant(clr As Media.Color, transparency As Double) As Media.Color
        ' CByte throws OverflowException unless transparency * 255 rounds into 0 to 255.
        Return Media.Color.FromArgb(CByte(transparency * 255), clr.R, clr.G, clr.B)
    End Function

    ''' <summary>
    ''' Gets the angle between two points (between a vector and X = 0)
    ''' </summary>
    ''' <param name="center">Start point of vector</param>
    ''' <param name="pos">End point of vector</param>
    ''' <returns>Angle (in degrees!)</returns>
    Public Shared Function AngleBetween(center As Point, pos As Point) As Double
        Dim vx As Double = pos.X - center.X
        Dim vy As Double = pos.Y - center.Y
        ' Atan2 gives -180 to 180, and adding 180 shifts this to 0 to 360. A point straight to the
        ' right of center returns 180, not 0.
        Return Math.Atan2(vy, vx) * 180 / Math.PI + 180
    End Function

    ''' <summary>
    ''' Gets the angle between two points (between a vector and X = 0)
    ''' </summary>
    ''' <param name="center">Start point of vector</param>
    ''' <param name="pos">End point of vector</param>
    ''' <returns>Angle (in radians!)</returns>
    Public Shared Function RadiansAngleBetween(center As Point, pos As Point) As Double
        Dim vx As Double = pos.X - center.X
        Dim vy As Double = pos.Y - center.Y
        ' Unlike AngleBetween, this is not shifted, so the range is -π to π.
        Return Math.Atan2(vy, vx)
    End Function

    Public Shared Function Distance(p1 As Point, p2 As Point) As Double
        Dim vx = p2.X - p1.X, vy = p2.Y - p1.Y
        Return Math.Sqrt(vx * vx + vy * vy)
    End Function

    ''' <summary>
    ''' Converts RGB value to CMYK
    ''' </summary>
    ''' <returns>Converted color</returns>
    Public Shared Function RGBtoCMYK(red As Integer, green As Integer, blue As Integer) As (Double, Double, Double, Double)
        Dim c As Double, m As Double, y As Double, k As Double

        ' Inputs are expected in 0 to 255, so c, m and y fall in 0 to 1.
        c = (255 - red) / 255.0
        m = (255 - green) / 255.0
        y = (255 - blue) / 255.0

        k = Math.Min(c, Math.Min(m, y))

        ' Pure black would divide by 1 - k = 0. Example: (255,128,0) gives (0, 0.498, 1, 0).
        If (k = 1) Then
            Return (0, 0, 0, 1)
        Else
            Return ((c - k) / (1 - k), (m - k) / (1 - k), (y - k) / (1 - k), k)
        End If
    End Function

    ''' <summary>
    ''' Converts CMYK value to RGB
    ''' </summary>
    ''' <returns>Converted color</returns>
    Public Shared Function CMYKtoRGB(alpha As Byte, c As Double, m As Double, y As Double, k As Double) As Media.Color
        Dim red As Integer, green As Integer, blue As Integer

        red = Convert.ToInt32((1 - c) * (1 - k) * 255)
        green = Convert.ToInt32((1 - m) * (1 - k) * 255)
        blue = Convert.ToInt32((1 - y) * (1 - k) * 255)

        ' CByte throws unless c, m, y and k keep each channel within 0 to 255.
        Return Media.Color.FromArgb(alpha, CByte(red), CByte(green), CByte(blue))
    End Function

    ''' <summary>
    ''' Allows us to get parent of specified type for calling control. (Needed because some implemented controls are encapsulated.)
    ''' </summary>
    ''' <typeparam name="T">Type of parent</typeparam>
    ''' <param name="element">Base control</param>
    ''' <returns>Parent with specified Type</returns>
    Public Shared Function FindParent(Of T As FrameworkElement)(element As FrameworkElement) As T
        ' The search starts with element itself, so it is returned when it is already a T.
        Dim parent As DependencyObject = element
        While parent IsNot Nothing
            If TypeOf parent Is T Then
                Return CType(parent, T)
            End If

            ' Only the visual tree is walked. Reaching the root ends the loop with Nothing.
            parent = Media.VisualTreeHelper.GetParent(parent)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Rotates specified vector by specified angle
    ''' </summary>
    ''' <param name="x0">Source point X</param>
    ''' <param name="y0">Source point Y</param>
    ''' <param name="rad">Angle to be rotated (radians)</param>
    Public Shared Function RotateVector2d(x0 As Double, y0 As Double, rad As Double) As Vector
        ' Rotating (1,0) by π/2 gives about (0,1); the cosine leaves a rounding residue near
        ' 6e-17.
        Return New Vector With {
            .X = x0 * Math.Cos(rad) - y0 * Math.Sin(rad),
            .Y = x0 * Math.Sin(rad) + y0 * Math.Cos(rad)
        }
    End Function

    Public Shared Function D2R(degree As Double) As Double
        ' Mod keeps the sign: 450 gives π/2 and -450 gives -π/2.
        Return (degree Mod 360) * Math.PI / 180
    End Function
End Class
