Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Press the button and drag: while the mouse is captured, each move samples the screen pixel
''' under the pointer and raises ColorChanged with it.
''' </summary>
Partial Public Class EyeDropperControl
    Inherits System.Windows.Controls.UserControl

    Public Event ColorChanged As Action(Of System.Drawing.Color)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub EyeDropper_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub EyeDropper_MouseMove(sender As Object, e As MouseEventArgs)
        If IsMouseCaptured Then RaiseEvent ColorChanged(ScreenPixel(System.Windows.Forms.Cursor.Position))
    End Sub

    Private Sub EyeDropper_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsMouseCaptured Then
            RaiseEvent ColorChanged(ScreenPixel(System.Windows.Forms.Cursor.Position))
            ReleaseMouseCapture()
        End If
    End Sub

    ''' <summary>
    ''' Copies the one screen pixel at p (device pixels) and returns its colour.
    ''' </summary>
    Private Shared Function ScreenPixel(p As System.Drawing.Point) As System.Drawing.Color
        Using bmp As New System.Drawing.Bitmap(1, 1)
            Using g = System.Drawing.Graphics.FromImage(bmp)
                g.CopyFromScreen(p, System.Drawing.Point.Empty, New System.Drawing.Size(1, 1))
            End Using
            Return bmp.GetPixel(0, 0)
        End Using
    End Function
End Class
