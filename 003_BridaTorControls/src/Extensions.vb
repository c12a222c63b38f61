' Renders a WPF element into a bitmap at 96 DPI or at a chosen DPI, then saves it as a PNG file or
' turns it into a System.Drawing.Bitmap through an in-memory PNG. Each render paints the element
' through a VisualBrush into a DrawingVisual over the element's descendant bounds. The element
' must already be laid out, because ActualWidth and ActualHeight set the bitmap size.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Drawing

Public Module Extensions

	<System.Runtime.CompilerServices.Extension>
	Public Function ToRenderTargetBitmap(ByVal v As FrameworkElement) As RenderTargetBitmap

		Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(v)
		' The pixel size comes from the layout size while the painted rectangle comes from the
		' descendant bounds, so content drawn outside the layout box is clipped.
		Dim renderTargetBmp As New RenderTargetBitmap(CInt(v.ActualWidth), CInt(v.ActualHeight), 96, 96, PixelFormats.Pbgra32)
		Dim drawingVisual As New DrawingVisual
		Using drawingContext As DrawingContext = drawingVisual.RenderOpen
			Dim visualBrush = New VisualBrush(v)
			drawingContext.DrawRectangle(visualBrush, Nothing, bounds)
		End Using
		renderTargetBmp.Render(drawingVisual)

		Return renderTargetBmp

	End Function

	''' <summary>
	''' iDPI scales the pixel size: a 300x200 element at 300 DPI gives 938x625 pixels, and the
	''' default of 96 DPI gives 300x200.
	''' </summary>
	<System.Runtime.CompilerServices.Extension>
	Public Function ToRenderTargetBitmapWithDPI(ByVal v As FrameworkElement, Optional iDPI As Integer = 96) As RenderTargetBitmap

		Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(v)
		' Dividing two Integers with / gives a Double in VB, so 144 DPI gives a factor of 1.5 and
		' not 1.
		Dim dpiFactor As Double = iDPI / 96
		Dim renderTargetBmp As New RenderTargetBitmap(CInt(v.ActualWidth * dpiFactor), CInt(v.ActualHeight * dpiFactor), iDPI, iDPI, PixelFormats.Pbgra32)
		Dim drawingVisual As New DrawingVisual
		Using drawingContext As DrawingContext = drawingVisual.RenderOpen
			Dim visualBrush = New VisualBrush(v)
			drawingContext.DrawRectangle(visualBrush, Nothing, bounds)
		End Using
		renderTargetBmp.Render(drawingVisual)

		Return renderTargetBmp

	End Function

	<System.Runtime.CompilerServices.Extension>
	Public Function ToBitmap(bmpSource As BitmapSource) As System.Drawing.Bitmap
		Dim bmpEncoder As New PngBitmapEncoder
		bmpEncoder.Frames.Add(BitmapFrame.Create(bmpSource))
		' The stream stays open because a System.Drawing.Bitmap needs its source stream for as
		' long as the bitmap lives.
		Dim ms As New MemoryStream()
		bmpEncoder.Save(ms)
		' Rewinds the stream so the Bitmap constructor reads the PNG from its first byte.
		ms.Seek(0, SeekOrigin.Begin)

		GC.Collect()
		GC.WaitForPendingFinalizers()
		GC.Collect()

		Return New System.Drawing.Bitmap(ms)
	End Function

	<System.Runtime.CompilerServices.Extension>
	Public Sub SaveAsPNG(ByVal bmp As RenderTargetBitmap, ByVal fileName As String)
		Dim encoder As New PngBitmapEncoder()
		encoder.Frames.Add(BitmapFrame.Create(bmp))
		' FileMode.Create overwrites a file that already exists under that name.
		Using stm As New FileStream(fileName, FileMode.Create, FileAccess.Write)
			encoder.Save(stm)
		End Using

		GC.Collect()
		GC.WaitForPendingFinalizers()
		GC.Collect()
	End Sub
End Module
