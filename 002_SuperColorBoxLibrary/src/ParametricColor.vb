' Holds one WPF color and exposes it at once as ARGB bytes, HSV doubles and CMYK doubles. Every
' channel setter builds a new color and assigns it through the Color setter. That setter stores
' the color, recomputes the cached HSV and CMYK fields from its RGB bytes and raises change
' notifications for every channel, so bound views stay in step whichever channel was edited.
Imports System.ComponentModel

Public Class ParametricColor
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' The single source of truth; the HSV and CMYK fields below are caches derived from it and
    ''' stay at 0 until Color is first assigned.
    ''' </summary>
    Private _Color As Windows.Media.Color


    Public Property R As Byte
        Get
            Return Color.R
        End Get
        Set(value As Byte)
            ' Rebuilds the color with only red replaced. For example, (A=128, R=0, G=10, B=20)
            ' with R set to 255 becomes FromArgb(128, 255, 10, 20). G, B and A follow the same
            ' pattern.
            Color = Windows.Media.Color.FromArgb(Color.A, value, Color.G, Color.B)
        End Set
    End Property
    Public Property G As Byte
        Get
            Return Color.G
        End Get
        Set(value As Byte)
            Color = Windows.Media.Color.FromArgb(Color.A, Color.R, value, Color.B)
        End Set
    End Property
    Public Property B As Byte
        Get
            Return Color.B
        End Get
        Set(value As Byte)
            Color = Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, value)
        End Set
    End Property
    Public Property A As Byte
        Get
            Return Color.A
        End Get
        Set(value As Byte)
            Color = Windows.Media.Color.FromArgb(value, Color.R, Color.G, Color.B)
        End Set
    End Property


    ''' <summary>
    ''' The setter stores the new hue first so that ColorFromHSV uses it together with the current
    ''' saturation and value. The Color setter then overwrites _H with whatever ColorToHSV derives
    ''' from the resulting RGB, which may differ from the value just set.
    ''' </summary>
    Private _H As Double
    Public Property H As Double
        Get
            Return _H
        End Get
        Set(value As Double)
            _H = value
            Color = HelperFunctions.ColorFromHSV(Color.A, _H, _S, _V)
        End Set
    End Property
    Private _S As Double
    Public Property S As Double
        Get
            Return _S
        End Get
        Set(value As Double)
            _S = value
            Color = HelperFunctions.ColorFromHSV(Color.A, _H, _S, _V)
        End Set
    End Property
    Private _V As Double
    Public Property V As Double
        Get
            Return _V
        End Get
        Set(value As Double)
            _V = value
            Color = HelperFunctions.ColorFromHSV(Color.A, _H, _S, _V)
        End Set
    End Property

    Private _C As Double
    Public Property C As Double
        Get
            Return _C
        End Get
        Set(value As Double)
            _C = value
            ' Alpha is carried over from the current color, and the other three CMYK components
            ' come from their cached fields. The cache is then rewritten from the converted RGB by
            ' the Color setter.
            Color = HelperFunctions.CMYKtoRGB(Color.A, _C, _M, _Y, _K)
        End Set
    End Property
    Private _M As Double
    Public Property M As Double
        Get
            Return _M
        End Get
        Set(value As Double)
            _M = value
            Color = HelperFunctions.CMYKtoRGB(Color.A, _C, _M, _Y, _K)
        End Set
    End Property
    Private _Y As Double
    Public Property Y As Double
        Get
            Return _Y
        End Get
        Set(value As Double)
            _Y = value
            Color = HelperFunctions.CMYKtoRGB(Color.A, _C, _M, _Y, _K)
        End Set
    End Property
    Private _K As Double
    Public Property K As Double
        Get
            Return _K
        End Get
        Set(value As Double)
            _K = value
            Color = HelperFunctions.CMYKtoRGB(Color.A, _C, _M, _Y, _K)
        End Set
    End Property

    Public Property Color As Windows.Media.Color
        Get
            Return _Color
        End Get
        Set(value As Windows.Media.Color)
            _Color = value
            ' HSV is computed through a System.Drawing color, while CMYK is computed directly from
            ' the RGB bytes. Alpha takes no part in either conversion.
            Dim hsv = HelperFunctions.ColorToHSV(HelperFunctions.WPFColorToSysDrawingColor(_Color))
            _H = hsv.Item1
            _S = hsv.Item2
            _V = hsv.Item3
            Dim cmyk = HelperFunctions.RGBtoCMYK(_Color.R, _Color.G, _Color.B)
            _C = cmyk.Item1
            _M = cmyk.Item2
            _Y = cmyk.Item3
            _K = cmyk.Item4


            ' All thirteen notifications are raised on every assignment, even when the value is
            ' unchanged, because one edit can alter any channel in the other two models.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Color"))

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("R"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("G"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("B"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("A"))

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("H"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("S"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("V"))

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("C"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("M"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Y"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("K"))
        End Set
    End Property
End Class
