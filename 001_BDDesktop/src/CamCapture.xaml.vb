' Shows live webcam video inside a WPF Image by driving a Video for Windows capture window through
' P/Invoke. StartStreaming creates and connects a capture window once, then starts a 50 ms Windows
' Forms timer. Each tick grabs a frame, has the driver copy it to the clipboard, reads it back as
' a System.Drawing image, re-encodes it as PNG and assigns the result to the control's own Source.
' The capture window handle is the shared state: Zero means no window, StartStreaming and Capture
' both create one on demand, and StopStreaming disconnects, destroys and resets it. IsStreaming
' follows the start and stop calls so bindings can read it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports BridaTor.VM

Partial Public Class CamCapture
    Inherits System.Windows.Controls.Image

#Region "Base API stuff"

#Region "Constants"

    ''' <summary>
    ''' Of these messages, the methods below send only WM_CAP_DRIVER_CONNECT,
    ''' WM_CAP_DRIVER_DISCONNECT, WM_CAP_GT_FRAME and WM_CAP_EDIT_COPY. WM_CAP_GT_FRAME has the same
    ''' value as WM_CAP_GRAB_FRAME, and WM_CAP_COPY has the same value as WM_CAP_EDIT_COPY.
    ''' </summary>
    Public Const WM_USER As Integer = 1024
    Public Const WM_CAP_START As Integer = 1024
    Public Const WM_CAP_CONNECT As Integer = 1034
    Public Const WM_CAP_DISCONNECT As Integer = 1035
    Public Const WM_CAP_COPY As Integer = 1054
    Public Const WM_CAP_GT_FRAME As Integer = 1084

    Public Const UNICODE As Boolean = True

    ' Misc. constants
    Public Const WM_CAP_UNICODE_START As Integer = 1124
    Public Const WM_CAP_GET_CAPSTREAMPTR As Integer = 1025
    Public Const WM_CAP_SET_CALLBACK_ERRORW As Integer = 1126
    Public Const WM_CAP_SET_CALLBACK_STATUSW As Integer = 1127
    Public Const WM_CAP_SET_CALLBACK_ERRORA As Integer = 1026
    Public Const WM_CAP_SET_CALLBACK_STATUSA As Integer = 1027
    ''' <summary>
    ''' Unsuffixed names such as this one reuse the values of the A-suffixed messages, not the
    ''' W-suffixed ones.
    ''' </summary>
    Public Const WM_CAP_SET_CALLBACK_ERROR As Integer = 1026
    Public Const WM_CAP_SET_CALLBACK_STATUS As Integer = 1027
    Public Const WM_CAP_SET_CALLBACK_YIELD As Integer = 1028
    Public Const WM_CAP_SET_CALLBACK_FRAME As Integer = 1029
    Public Const WM_CAP_SET_CALLBACK_VIDEOSTREAM As Integer = 1030
    Public Const WM_CAP_SET_CALLBACK_WAVESTREAM As Integer = 1031
    Public Const WM_CAP_GET_USER_DATA As Integer = 1032
    Public Const WM_CAP_SET_USER_DATA As Integer = 1033

    ' Driver Connect, Disconnect
    Public Const WM_CAP_DRIVER_CONNECT As Integer = 1034
    Public Const WM_CAP_DRIVER_DISCONNECT As Integer = 1035

    ' Driver Get Name, Version
    Public Const WM_CAP_DRIVER_GET_NAMEA As Integer = 1036
    Public Const WM_CAP_DRIVER_GET_VERSIONA As Integer = 1037
    Public Const WM_CAP_DRIVER_GET_NAMEW As Integer = 1136
    Public Const WM_CAP_DRIVER_GET_VERSIONW As Integer = 1137
    Public Const WM_CAP_DRIVER_GET_NAME As Integer = 1036
    Public Const WM_CAP_DRIVER_GET_VERSION As Integer = 1037
    Public Const WM_CAP_DRIVER_GET_CAPS As Integer = 1038

    ' File-related Messages
    Public Const WM_CAP_FILE_SET_CAPTURE_FILEA As Integer = 1044
    Public Const WM_CAP_FILE_GET_CAPTURE_FILEA As Integer = 1045
    Public Const WM_CAP_FILE_SAVEASA As Integer = 1047
    Public Const WM_CAP_FILE_SAVEDIBA As Integer = 1049
    Public Const WM_CAP_FILE_SET_CAPTURE_FILEW As Integer = 1144
    Public Const WM_CAP_FILE_GET_CAPTURE_FILEW As Integer = 1145
    Public Const WM_CAP_FILE_SAVEASW As Integer = 1147
    Public Const WM_CAP_FILE_SAVEDIBW As Integer = 1149
    Public Const WM_CAP_FILE_SET_CAPTURE_FILE As Integer = 1044
    Public Const WM_CAP_FILE_GET_CAPTURE_FILE As Integer = 1045
    Public Const WM_CAP_FILE_SAVEAS As Integer = 1047
    Public Const WM_CAP_FILE_SAVEDIB As Integer = 1049
    Public Const WM_CAP_FILE_ALLOCATE As Integer = 1046
    Public Const WM_CAP_FILE_SET_INFOCHUNK As Integer = 1048

    ' Edit Messages
    Public Const WM_CAP_EDIT_COPY As Integer = 1054

    ' Status and Error Messages
    Public Const WM_CAP_SET_AUDIOFORMAT As Integer = 1059
    Public Const WM_CAP_GET_AUDIOFORMAT As Integer = 1060

    ' Dialog Messages 
    Public Const WM_CAP_DLG_VIDEOFORMAT As Integer = 1065
    Public Const WM_CAP_DLG_VIDEOSOURCE As Integer = 1066
    Public Const WM_CAP_DLG_VIDEODISPLAY As Integer = 1067
    Public Const WM_CAP_GET_VIDEOFORMAT As Integer = 1068
    Public Const WM_CAP_SET_VIDEOFORMAT As Integer = 1069
    Public Const WM_CAP_DLG_VIDEOCOMPRESSION As Integer = 1070

    ' Preview Messages
    Public Const WM_CAP_SET_PREVIEW As Integer = 1074
    Public Const WM_CAP_SET_OVERLAY As Integer = 1075
    Public Const WM_CAP_SET_PREVIEWRATE As Integer = 1076
    Public Const WM_CAP_SET_SCALE As Integer = 1077
    Public Const WM_CAP_GET_STATUS As Integer = 1078
    Public Const WM_CAP_SET_SCROLL As Integer = 1079

    ' Capture Sequence Messages
    Public Const WM_CAP_GRAB_FRAME As Integer = 1084
    Public Const WM_CAP_GRAB_FRAME_NOSTOP As Integer = 1085
    Public Const WM_CAP_SEQUENCE As Integer = 1086
    Public Const WM_CAP_SEQUENCE_NOFILE As Integer = 1087
    Public Const WM_CAP_SET_SEQUENCE_SETUP As Integer = 1088
    Public Const WM_CAP_GET_SEQUENCE_SETUP As Integer = 1089

    ' MCI Device Message
    Public Const WM_CAP_SET_MCI_DEVICEA As Integer = 1090
    Public Const WM_CAP_GET_MCI_DEVICEA As Integer = 1091
    Public Const WM_CAP_SET_MCI_DEVICEW As Integer = 1190
    Public Const WM_CAP_GET_MCI_DEVICEW As Integer = 1191
    Public Const WM_CAP_SET_MCI_DEVICE As Integer = 1090
    Public Const WM_CAP_GET_MCI_DEVICE As Integer = 1091

    ' Messages added for Win95
    Public Const WM_CAP_STOP As Integer = 1092
    Public Const WM_CAP_ABORT As Integer = 1093
    Public Const WM_CAP_SINGLE_FRAME_OPEN As Integer = 1094
    Public Const WM_CAP_SINGLE_FRAME_CLOSE As Integer = 1095
    Public Const WM_CAP_SINGLE_FRAME As Integer = 1096

    ' Palette Messages
    Public Const WM_CAP_PAL_OPENA As Integer = 1104
    Public Const WM_CAP_PAL_SAVEA As Integer = 1105
    Public Const WM_CAP_PAL_OPENW As Integer = 1204
    Public Const WM_CAP_PAL_SAVEW As Integer = 1205
    Public Const WM_CAP_PAL_OPEN As Integer = 1104
    Public Const WM_CAP_PAL_SAVE As Integer = 1105
    Public Const WM_CAP_PAL_PASTE As Integer = 1106
    Public Const WM_CAP_PAL_AUTOCREATE As Integer = 1107
    Public Const WM_CAP_PAL_MANUALCREATE As Integer = 1108

    Public Const WM_CAP_SET_CALLBACK_CAPCONTROL As Integer = 1109

    Public Const WM_CAP_UNICODE_END As Integer = 1205
    Public Const WM_CAP_END As Integer = 1205

#End Region

#Region "API methods"

    ''' <summary>
    ''' Every call in this class passes 0 for both wParam and lParam.
    ''' </summary>
    <DllImport("user32", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' The calls below use the ANSI entry point with style 0 and no parent window, and size the
    ''' window from the control's ActualWidth and ActualHeight.
    ''' </summary>
    <DllImport("avicap32.dll")>
    Public Shared Function capCreateCaptureWindowA(ByVal lpszWindowName As String, ByVal dwStyle As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hwndParent As IntPtr, ByVal nID As Integer) As IntPtr
    End Function

    <DllImport("user32")>
    Public Shared Function DestroyWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' IntPtr.Zero means no capture window exists; StartStreaming and Capture both test for it
    ''' before creating and connecting one.
    ''' </summary>
    Private m_CapHwnd As IntPtr

#End Region

#Region "Properties"

    ''' <summary>
    ''' Registered read-only and starting as False, so only code holding the private key can change
    ''' it: here StartStreaming and StopStreaming. Bindings and other code can only read it.
    ''' </summary>
    Private Shared ReadOnly IsStreamingPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("IsStreaming", GetType(Boolean), GetType(CamCapture), New PropertyMetadata(False))
    Public Shared ReadOnly IsStreamingProperty As DependencyProperty = IsStreamingPropertyKey.DependencyProperty
    Public ReadOnly Property IsStreaming As Boolean
        Get
            Return GetValue(IsStreamingProperty)
        End Get
    End Property

#End Region


#Region "Events"

    Public Event FrameCaptured As Action(Of ImageSource)

#End Region

#Region "Methods"

#Region "Constuctor"
    ''' <summary>
    ''' tmrRefreshFrame is built by its field initializer before this body runs, so AddHandler
    ''' attaches to a live timer.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler tmrRefreshFrame.Tick, AddressOf tmrRefreshFrame_Tick
    End Sub
#End Region

    Public Sub StartStreaming()
#Region "Start web cam"
        Try

            ' The window is created only when none exists, so calling StartStreaming while already
            ' running just restarts the timer and reuses the connection. CInt rounds the layout
            ' size, so an ActualWidth of 320.6 gives 321; before the first layout pass both sizes
            ' are 0.
            If m_CapHwnd = IntPtr.Zero Then
                m_CapHwnd = capCreateCaptureWindowA("WebCap", 0, 0, 0, CInt(Me.ActualWidth), CInt(Me.ActualHeight), IntPtr.Zero, 0)
                SendMessage(m_CapHwnd, WM_CAP_DRIVER_CONNECT, 0, 0)
            End If

            tmrRefreshFrame.Start()
            ' IsStreaming becomes True only if creation, connection and the timer start all
            ' succeeded.
            Me.SetValue(IsStreamingPropertyKey, True)
        Catch er As Exception
            ' After the error is shown, StopStreaming resets the timer, the handle and
            ' IsStreaming, so a failed start leaves the control fully stopped.
            ViewModelLocator.DlgService.ShowMessage(er.Message, True)
            StopStreaming()
        End Try
#End Region
    End Sub

    Public Sub StopStreaming()
#Region "Stop web cam"
        Try
            tmrRefreshFrame.Stop()
            ' Disconnect is sent while the window handle is still valid, before DestroyWindow
            ' releases it.
            SendMessage(m_CapHwnd, WM_CAP_DRIVER_DISCONNECT, 0, 0)
            ' The window is destroyed, and resetting to Zero makes the next start or tick create
            ' and connect a new one.
            DestroyWindow(m_CapHwnd)
            m_CapHwnd = IntPtr.Zero
            Me.SetValue(IsStreamingPropertyKey, False)
        Catch er As Exception
            ViewModelLocator.DlgService.ShowMessage(er.Message, True)
        End Try
#End Region
    End Sub

    ''' <summary>
    ''' Guards the tick handler: while one tick is still capturing, a further tick does nothing
    ''' instead of starting a second capture.
    ''' </summary>
    Private _IsWriting As Boolean = False
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, where both the clipboard read and the
    ''' WPF Source assignment run. A 50 ms interval allows at most 20 frames per second, fewer when
    ''' a capture takes longer.
    ''' </summary>
    Private tmrRefreshFrame As New System.Windows.Forms.Timer() With {.Interval = 50, .Enabled = False}
    Private Sub tmrRefreshFrame_Tick(sender As Object, e As EventArgs)
        Try
            If Not _IsWriting Then
                _IsWriting = True
                ' Capture returns Nothing when the clipboard holds no image; Using accepts
                ' Nothing, and the frame is skipped, so the previous Source stays shown. The
                ' System.Drawing image is disposed after conversion because the BitmapImage no
                ' longer reads from it.
                Using bmp = Capture()
                    If bmp IsNot Nothing Then
                        MyBase.Source = ConvertToBitmapImage(bmp)
                    End If
                End Using
            End If
        Catch er As Exception
            ' Stopping first keeps the timer from raising more ticks while the message is shown.
            StopStreaming()
            ViewModelLocator.DlgService.ShowMessage(er.Message, True)

        Finally
            ' Reset in Finally so one failed tick does not leave every later tick skipped.
            _IsWriting = False
        End Try
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Returns the current frame, or Nothing when the clipboard yields no image. Window creation
    ''' here mirrors StartStreaming, so a tick that finds no window still gets a connected one.
    ''' </summary>
    Private Function Capture() As System.Drawing.Image
        Dim src As System.Drawing.Image

        'Force refresh if we've lost our connection
        If m_CapHwnd = IntPtr.Zero Then
            m_CapHwnd = capCreateCaptureWindowA("WebCap", 0, 0, 0, CInt(Me.ActualWidth), CInt(Me.ActualHeight), IntPtr.Zero, 0)
            SendMessage(m_CapHwnd, WM_CAP_DRIVER_CONNECT, 0, 0)
        End If

        ' The frame is grabbed first and then copied to the system clipboard, which replaces
        ' whatever the clipboard held; Clipboard.GetImage then reads that copy back.
        SendMessage(m_CapHwnd, WM_CAP_GT_FRAME, 0, 0)
        SendMessage(m_CapHwnd, WM_CAP_EDIT_COPY, 0, 0)

        Dim clipboardImage As System.Drawing.Image = System.Windows.Forms.Clipboard.GetImage()
        If clipboardImage IsNot Nothing Then
            src = clipboardImage
        Else
            src = Nothing
        End If
        Return src
    End Function

    ''' <summary>
    ''' Converts a System.Drawing image into a WPF BitmapImage by round-tripping it through PNG in
    ''' memory.
    ''' </summary>
    Private Function ConvertToBitmapImage(img As System.Drawing.Image) As BitmapImage
        Using ms As New MemoryStream()
            img.Save(ms, ImageFormat.Png)
            ' Rewinds the stream so the decoder reads from the first byte that Save wrote.
            ms.Position = 0
            Dim bi As New BitmapImage()
            bi.BeginInit()
            ' OnLoad makes EndInit decode the whole stream at once; without it the image would
            ' still need ms after Using has disposed it on return.
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.StreamSource = ms
            bi.EndInit()
            Return bi
        End Using
    End Function

    ''' <summary>
    ''' Copies source's pixels into target in one call, reading them as 32-bit ARGB rows. Stride
    ''' times Height gives the buffer size: a 640x480 bitmap has a stride of 2560 and a size of
    ''' 1,228,800 bytes. The target must be at least the source's width and height and use a
    ''' matching 32-bit layout.
    ''' </summary>
    Private Sub Write(target As WriteableBitmap, source As Bitmap)
        Dim bitmapData = source.LockBits(New Rectangle(0, 0, source.Width, source.Height), ImageLockMode.[ReadOnly], System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            target.WritePixels(New Int32Rect(0, 0, source.Width, source.Height), bitmapData.Scan0, bitmapData.Stride * bitmapData.Height, bitmapData.Stride)
        Finally
            ' Unlocking in Finally releases source even when WritePixels throws.
            source.UnlockBits(bitmapData)
        End Try
    End Sub

#End Region


#End Region


End Class
