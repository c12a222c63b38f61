Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports BridaTor.VM

Namespace Controls
    ''' <summary>
    ''' Resizes every selected, unlocked rectangular object by the same amount. The thumb's
    ''' HorizontalAlignment and VerticalAlignment name the edges it moves (Left/Right, Top/Bottom;
    ''' Stretch and Center leave that direction alone). While dragging, each item shows a
    ''' ResizeAdorner; the size and location are written on completion, keeping the opposite edge
    ''' where it was drawn.
    ''' </summary>
    Public Class ResizeThumb
        Inherits ThumbBase

        Private _Adorner As ResizeAdorner

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Function GetResizableItems() As IEnumerable(Of DesignerItem)
            Return GetSelectedUnlockedDesignerItems().Where(Function(di) TypeOf di.DataContext Is RectangularObject)
        End Function

        ''' <summary>
        ''' The drag in the item's own (unrotated) space, so the edges follow the mouse along the
        ''' object's sides.
        ''' </summary>
        Protected Function GetDelta() As Vector
            Return Mouse.GetPosition(_DesignerItem) - MouseDownPosDI
        End Function

        Protected Overrides Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)
            MyBase.OnDragStarted(sender, e)

            For Each di In GetResizableItems()
                Dim thumb = di.GetVisualDescendent(Of ResizeThumb)()
                If thumb IsNot Nothing Then
                    Dim ro As RectangularObject = di.DataContext
                    ro.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Scale, True)
                    thumb._Adorner = New ResizeAdorner(_IC, di, ro.Size.ToSize, ro.Rotation, New Point(ro.PivotX, ro.PivotY), di.GetRenderTransformAsClone, _DVM.Zoom)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)
            MyBase.OnDragDelta(sender, e)

            Dim delta = GetDelta()
            For Each di In GetResizableItems()
                Dim thumb = di.GetVisualDescendent(Of ResizeThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    thumb._Adorner.UpdateTranslation(delta.X, delta.Y, HorizontalAlignment, VerticalAlignment)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)
            Dim delta = GetDelta()

            For Each di In GetResizableItems()
                Dim ro As RectangularObject = di.DataContext
                Dim thumb = di.GetVisualDescendent(Of ResizeThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    If Not e.Canceled AndAlso _DragSessionHasDelta Then
                        ApplyResize(ro, delta.X, delta.Y)
                    End If
                    thumb._Adorner.Destroy()
                    thumb._Adorner = Nothing
                End If
                ro.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Scale, False)
            Next

            _DVM.Selection.RaisePropertyChanged("Width")
            _DVM.Selection.RaisePropertyChanged("Height")
            _DVM.Selection.RaisePropertyChanged("LocationX")
            _DVM.Selection.RaisePropertyChanged("LocationY")
        End Sub

        ''' <summary>
        ''' The same sizes and offsets that ResizeAdorner.UpdateTranslation shows, written to the
        ''' object. No side goes below the object's minimum size.
        ''' </summary>
        Private Sub ApplyResize(ro As RectangularObject, left As Double, top As Double)
            Dim sinR = Math.Sin(ro.Rotation * Math.PI / 180)
            Dim cosR = Math.Cos(ro.Rotation * Math.PI / 180)
            Dim w = ro.Size.Width
            Dim h = ro.Size.Height
            Dim dx As Double = 0
            Dim dy As Double = 0

            Select Case HorizontalAlignment
                Case HorizontalAlignment.Left
                    left = Math.Min(left, w - ro.MinWidth)
                    w -= left
                    dx = left * (1 + cosR) / 2
                    dy = left * sinR / -2
                Case HorizontalAlignment.Right
                    left = Math.Max(left, ro.MinWidth - w)
                    w += left
                    dx = left * (1 - cosR) / 2
                    dy = left * sinR / 2
            End Select

            Select Case VerticalAlignment
                Case VerticalAlignment.Top
                    top = Math.Min(top, h - ro.MinHeight)
                    h -= top
                    dy += top * (1 + cosR) / 2
                    dx += top * sinR / 2
                Case VerticalAlignment.Bottom
                    top = Math.Max(top, ro.MinHeight - h)
                    h += top
                    dy += top * (1 - cosR) / 2
                    dx += top * sinR / -2
            End Select

            ro.Size = New SizeClass(Math.Max(0, w), Math.Max(0, h))
            ro.Location = New PointClass(ro.Location.X + dx, ro.Location.Y + dy)
        End Sub
    End Class
End Namespace
