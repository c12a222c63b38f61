Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports BridaTor.VM

Namespace Controls
    ''' <summary>
    ''' Moves every selected, unlocked object except lines (LineDragThumb moves those). While
    ''' dragging, only each item's ghost (DragAdorner) moves; the locations are written once, on
    ''' completion. With SnapToGuides on, the move snaps to the nearest guides.
    ''' </summary>
    Public Class MoveThumb
        Inherits ThumbBase

        ''' <summary>
        ''' Each item's own MoveThumb holds that item's ghost. The thumb being dragged creates and
        ''' clears the ghosts on the thumbs of all movable items, so this field is set on instances
        ''' other than Me.
        ''' </summary>
        Private _Adorner As DragAdorner

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Function GetMovableItems() As IEnumerable(Of DesignerItem)
            Return GetSelectedUnlockedDesignerItems().Where(Function(di) Not TypeOf di.DataContext Is Line)
        End Function

        ''' <summary>
        ''' The delta is the whole offset from the press point in designer coordinates, not the sum
        ''' of DragDelta's increments, so every call returns the total move so far. For example, a
        ''' press at (100, 50) with the mouse now at (130, 45) gives (30, -5).
        ''' </summary>
        Protected Function GetDelta() As Vector
            Dim delta As Vector = Mouse.GetPosition(_Designer) - MouseDownPos
            If _DVM.SnapToGuides Then delta = GetNearestGuidelines(delta)
            Return delta
        End Function

        Protected Overrides Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)
            MyBase.OnDragStarted(sender, e)

            ' An item whose template holds no MoveThumb gets no ghost here, so OnDragCompleted
            ' leaves its location alone.
            For Each di In GetMovableItems()
                Dim thumb = di.GetVisualDescendent(Of MoveThumb)()
                If thumb IsNot Nothing Then
                    Dim drobj As DrawingObject = di.DataContext
                    drobj.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Translate, True)
                    Dim content = CType(di.Template.FindName("PART_ContentPresenter", di), FrameworkElement)
                    ' The ghost starts from a frozen copy of the item's current placement and the
                    ' zoom. It uses the content presenter when the template has one and the whole
                    ' item otherwise.
                    thumb._Adorner = New DragAdorner(_IC, If(content, di), drobj.Size.ToSize, New Point(drobj.PivotX, drobj.PivotY), di.GetRenderTransformAsClone, _DVM.Zoom)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)
            MyBase.OnDragDelta(sender, e)

            ' The delta is computed once per event and applied to all ghosts, so the items move
            ' together.
            Dim delta = GetDelta()
            For Each di In GetMovableItems()
                Dim thumb = di.GetVisualDescendent(Of MoveThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    thumb._Adorner.UpdateTranslation(delta.X, delta.Y)
                End If
            Next
        End Sub

        Protected Overrides Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)
            ' The final delta is read from the mouse again, so a move after the last DragDelta is
            ' still written.
            Dim delta = GetDelta()

            For Each di In GetMovableItems()
                Dim drobj As DrawingObject = di.DataContext
                Dim thumb = di.GetVisualDescendent(Of MoveThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    ' A cancelled or motionless drag leaves the location untouched.
                    If Not e.Canceled AndAlso _DragSessionHasDelta Then
                        ' Location is replaced with a new PointClass rather than changed in place.
                        ' For example, (10, 20) plus (30, -5) becomes (40, 15).
                        drobj.Location = New PointClass(drobj.Location.X + delta.X, drobj.Location.Y + delta.Y)
                    End If
                    thumb._Adorner.Destroy()
                    thumb._Adorner = Nothing
                End If
                ' Ending the operation announces the new Location once, for the undo history.
                drobj.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Translate, False)
            Next

            ' These are raised once, after all items have moved, so bindings on the selection
            ' re-read the location a single time.
            _DVM.Selection.RaisePropertyChanged("LocationX")
            _DVM.Selection.RaisePropertyChanged("LocationY")
        End Sub
    End Class
End Namespace
