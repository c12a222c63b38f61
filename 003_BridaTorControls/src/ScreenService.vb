Imports System.Windows
Imports System.Windows.Media
Imports BridaTor.Common

''' <summary>
''' Screen information for the view models: the primary monitor's pixels per device-independent
''' pixel, read from the main window when it exists and from the system DPI otherwise (also
''' off the UI thread). The designer registers it at start; DrawingViewer does in other hosts.
''' </summary>
Public Class ScreenService
    Implements IScreenService

    Public Function GetPixelsPerDip() As Double Implements IScreenService.GetPixelsPerDip
        ' The window can only be read on the UI thread; text is also measured on worker threads.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher.CheckAccess() AndAlso Application.Current.MainWindow IsNot Nothing Then
            Return VisualTreeHelper.GetDpi(Application.Current.MainWindow).PixelsPerDip
        End If
        Using g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            Return g.DpiX / 96.0
        End Using
    End Function
End Class
