' Stand-in for WpfCap: a camera is a device, so this player offers one stand-in camera whose
' frames it draws itself (a moving sweep, the time and a frame count), FrameRate times a second,
' and shows them like a live camera image. CaptureFrame hands out the frame on show.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports BridaTor.Common

Namespace WpfCap

    Public Class CapPlayer
        Inherits Image
        Implements ICamCaptureService(Of BitmapSource)

        Private Const FrameWidth As Integer = 640
        Private Const FrameHeight As Integer = 480
        Private Shared ReadOnly StandInDevice As New IDName("stand-in-camera-0", "Stand-in camera (drawn frames)")

        Private ReadOnly _Timer As DispatcherTimer
        Private _Frame As BitmapSource
        Private _FrameCount As Long
        Private _FrameRate As Double = 25

        Public Sub New()
            _Timer = New DispatcherTimer(DispatcherPriority.Render, Dispatcher)
            _Timer.Interval = TimeSpan.FromSeconds(1 / _FrameRate)
            AddHandler _Timer.Tick, Sub() ShowFrame(DrawFrame())
        End Sub

        ''' <summary>Frames drawn per second while streaming.</summary>
        Public Property FrameRate As Double
            Get
                Return _FrameRate
            End Get
            Set(value As Double)
                If value <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(value), "The frame rate must be above zero.")
                _FrameRate = value
                _Timer.Interval = TimeSpan.FromSeconds(1 / value)
            End Set
        End Property

        Public ReadOnly Property Devices As IEnumerable(Of IDName) Implements ICamCaptureService(Of BitmapSource).Devices
            Get
                Return {StandInDevice}
            End Get
        End Property

        Public ReadOnly Property IsStreaming As Boolean Implements ICamCaptureService(Of BitmapSource).IsStreaming
            Get
                Return _Timer.IsEnabled
            End Get
        End Property

        Public Sub StartStreaming(deviceMoniker As String) Implements ICamCaptureService(Of BitmapSource).StartStreaming
            If deviceMoniker <> StandInDevice.ID Then Throw New ArgumentException("No capture device has the moniker """ & deviceMoniker & """.", NameOf(deviceMoniker))
            _FrameCount = 0
            ShowFrame(DrawFrame())
            _Timer.Start()
        End Sub

        Public Sub StopStreaming() Implements ICamCaptureService(Of BitmapSource).StopStreaming
            _Timer.Stop()
            ShowFrame(Nothing)
        End Sub

        ''' <summary>The frame on show, or Nothing when not streaming.</summary>
        Public Function CaptureFrame() As BitmapSource Implements ICamCaptureService(Of BitmapSource).CaptureFrame
            Return _Frame
        End Function

        Private Sub ShowFrame(frame As BitmapSource)
            _Frame = frame
            Source = frame
        End Sub

        Private Function DrawFrame() As BitmapSource
            _FrameCount += 1
            Dim l_Now = DateTime.Now
            Dim l_Visual As New DrawingVisual
            Using l_Context = l_Visual.RenderOpen()
                l_Context.DrawRectangle(New LinearGradientBrush(Color.FromRgb(40, 60, 90), Color.FromRgb(10, 15, 25), 90), Nothing, New Rect(0, 0, FrameWidth, FrameHeight))
                ' A line sweeping round once every ten seconds shows that the picture moves.
                Dim l_Centre As New Point(FrameWidth / 2, FrameHeight / 2)
                Dim l_Angle = (l_Now.Second Mod 10 + l_Now.Millisecond / 1000.0) * Math.PI / 5
                Dim l_Pen As New Pen(Brushes.LightGreen, 3)
                l_Context.DrawEllipse(Nothing, New Pen(Brushes.SlateGray, 2), l_Centre, 150, 150)
                l_Context.DrawLine(l_Pen, l_Centre, New Point(l_Centre.X + 150 * Math.Sin(l_Angle), l_Centre.Y - 150 * Math.Cos(l_Angle)))
                Dim l_Text As New FormattedText(StandInDevice.Name & Environment.NewLine & l_Now.ToString("yyyy-MM-dd HH:mm:ss.f", CultureInfo.InvariantCulture) & Environment.NewLine & "Frame " & _FrameCount.ToString(CultureInfo.InvariantCulture),
                                                CultureInfo.InvariantCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 22, Brushes.White, 1.0)
                l_Context.DrawText(l_Text, New Point(16, 12))
            End Using
            Dim l_Bitmap As New RenderTargetBitmap(FrameWidth, FrameHeight, 96, 96, PixelFormats.Pbgra32)
            l_Bitmap.Render(l_Visual)
            l_Bitmap.Freeze()
            Return l_Bitmap
        End Function

    End Class

End Namespace
