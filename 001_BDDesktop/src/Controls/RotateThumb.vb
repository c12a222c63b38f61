Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports BridaTor.VM

Namespace Controls
    ''' <summary>
    ''' Rotates every selected, unlocked rectangular object about its own pivot by the angle the
    ''' mouse sweeps around this item's pivot. While dragging, each item shows a RotateAdorner;
    ''' the rotation is written on completion.
    ''' </summary>
    Public Class RotateThumb
        Inherits ThumbBase

        ''' <summary>
        ''' Each item's RotateThumb keeps its ghost and its own start angle. The dragged thumb sets
        ''' these on the thumbs of all rotatable items.
        ''' </summary>
        Private _Adorner As RotateAdorner
        Private _StartAngle As Double
        ''' <summary>
        ''' This is set only on the dragged thumb. It is the single centre about which the mouse
        ''' sweep is measured for every item.
        ''' </summary>
        Private _PivotOnCanvas As Point

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Function GetRotatableItems() As IEnumerable(Of DesignerItem)
            Return GetSelectedUnlockedDesignerItems().Where(Function(di) TypeOf di.DataContext Is RectangularObject)
        End Function

        ''' <summary>
        ''' Degrees swept by the mouse around the pivot since the drag started.
        ''' </summary>
        Protected Function GetAngle() As Double
            ' Vector.AngleBetween gives signed degrees in (-180, 180], positive clockwise on
            ' screen because y grows downward. For example, a press at pivot + (50, 0) and the
            ' mouse at pivot + (0, 50) give 90. Going more than half a turn round flips the sign.
            Return Vector.AngleBetween(MouseDownPos - _PivotOnCanvas, Mouse.GetPosition(_Designer) - _PivotOnCanvas)
        End Function

        Protected Overrides Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)
            MyBase.OnDragStarted(sender, e)

            ' The sweep is measured only around the dragged item's pivot. Each selected item then
            ' turns by that same angle about its own pivot.
            Dim own = TryCast(_DrawingObject, RectangularObject)
            If own IsNot Nothing Then
                ' TranslatePoint passes through the item's render transform, so the pivot is taken
                ' where it is drawn on the canvas, rotation and location included.
                _PivotOnCanvas = _DesignerItem.TranslatePoint(New Point(own.PivotX, own.PivotY), _Designer)
            End If

            For Each di In GetRotatableItems()
                Dim thumb = di.GetVisualDescendent(Of RotateThumb)()
                If thumb IsNot Nothing Then
                    Dim ro As RectangularObject = di.DataContext
                    ro.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Rotate, True)
                    Dim content = CType(di.Template.FindName("PART_ContentPresenter", di), FrameworkElement)
                    ' The start angle is saved per item, so items with different rotations each
                    ' add the same sweep to their own angle.
                    thumb._StartAngle = ro.Rotation
                    thumb._Adorner = New RotateAdorner(_IC, If(content, di), ro.Size.ToSize, New Point(ro.PivotX, ro.PivotY), di.GetRenderTransformAsClone, _DVM.Zoom)
                    ' The ghost shows the current rotation at once, before the mouse moves.
                    thumb._Adorner.UpdateRotation(ro.Rotation)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)
            MyBase.OnDragDelta(sender, e)

            ' The angle is computed once per event and shared by all ghosts.
            Dim angle = GetAngle()
            For Each di In GetRotatableItems()
                Dim thumb = di.GetVisualDescendent(Of RotateThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    thumb._Adorner.UpdateRotation(thumb._StartAngle + angle)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)
            ' The final angle is read from the mouse again, not from the ghosts.
            Dim angle = GetAngle()

            For Each di In GetRotatableItems()
                Dim ro As RectangularObject = di.DataContext
                Dim thumb = di.GetVisualDescendent(Of RotateThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    ' VB's Mod keeps the sign of the dividend, so the +360 brings negatives back
                    ' into range. A start of 10 plus a sweep of -40 gives -30, then 330, then 330.
                    ' A start of 350 plus 30 gives 380, which becomes 20.
                    If Not e.Canceled AndAlso _DragSessionHasDelta Then
                        ' Kept within 0 to 360 degrees.
                        ro.Rotation = ((thumb._StartAngle + angle) Mod 360 + 360) Mod 360
                    End If
                    thumb._Adorner.Destroy()
                    thumb._Adorner = Nothing
                End If
                ' This is called for every rotatable item, including one without a ghost, so each
                ' item's manipulation is ended.
                ro.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Rotate, False)
            Next

            ' Rotation is raised once on the selection, after every item has been written.
            _DVM.Selection.RaisePropertyChanged("Rotation")
        End Sub
    End Class
End Namespace
