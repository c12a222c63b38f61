Imports BD_Desktop.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports BridaTor.VM
Imports Xceed.Wpf.Toolkit

Namespace Controls
    ''' <summary>
    ''' Drags every selected, unlocked line together. While dragging, only each line's adorner
    ''' moves; the line coordinates are written once, on completion.
    ''' </summary>
    Public Class LineDragThumb
        Inherits ThumbBase

        Private _Adorner As LineDragAdorner

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        '''     Called when the Thumb has started to be dragged.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)
            MyBase.OnDragStarted(sender, e)

            ' The adorner is stored on each line's own thumb, not on this one. A line whose item
            ' has no LineDragThumb gets no preview.
            For Each di In GetSelectedUnlockedLines()
                Dim thumb = di.GetVisualDescendent(Of LineDragThumb)()
                If thumb IsNot Nothing Then
                    Dim _line As BridaTor.VM.Line = di.DataContext
                    _line.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Translating, True)
                    ' The first visual child of the item's ContentPresenter must be a Shapes.Line,
                    ' or DirectCast throws.
                    Dim shape = DirectCast(VisualTreeHelper.GetChild(di.GetVisualDescendent(Of ContentPresenter)(), 0), System.Windows.Shapes.Line)
                    thumb._Adorner = New LineDragAdorner(_IC, shape, _line, _line.Size.ToSize, New Point(_line.PivotX, _line.PivotY), di.GetRenderTransformAsClone, _DVM.Zoom)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Called when the Thumb is dragging.
        ''' </summary>
        ''' <param name="sender"> The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)
            MyBase.OnDragDelta(sender, e)

            ' Mouse position relative to designer canvas.
            Dim _mousePos As Point = Mouse.GetPosition(_Designer)
            ' This is the total offset since the mouse went down, in canvas space, not a per-event
            ' step. For example, down at (10,10) and now at (25,4) gives (15,-6).
            Dim _delta As Vector = _mousePos - MouseDownPos

            For Each di In GetSelectedUnlockedLines()
                Dim thumb = di.GetVisualDescendent(Of LineDragThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    thumb._Adorner.UpdateTranslation(_delta.X, _delta.Y)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Called when the Thumb has been dragged.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e"> The event args.</param>
        Protected Overrides Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)

            ' Mouse position relative to designer canvas.
            Dim _mousePos As Point = Mouse.GetPosition(_Designer)
            Dim _delta As Vector = _mousePos - MouseDownPos

            For Each di In GetSelectedUnlockedLines()
                Dim _line As DrawingObject = di.DataContext
                ' The transforming flag is cleared for every matched line, even when the drag was
                ' cancelled or the line had no adorner.
                _line.SetIsUserTransforming(BridaTor.VM.ManipulationModes.Translating, False)

                Dim thumb = di.GetVisualDescendent(Of LineDragThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    ' A cancelled or motionless drag leaves the coordinates untouched, but the
                    ' adorner is still destroyed.
                    If Not e.Canceled AndAlso _DragSessionHasDelta Then
                        With CType(_line, BridaTor.VM.Line)
                            ' Both end points shift by the same delta, so the line keeps its
                            ' length and angle.
                            .X1 += _delta.X
                            .Y1 += _delta.Y
                            .X2 += _delta.X
                            .Y2 += _delta.Y
                        End With
                    End If

                    thumb._Adorner.Destroy()
                    thumb._Adorner = Nothing
                End If
            Next

            'force UI update to avoid binding overhead while dragging
            'changes to Shape bc during MoveThumb.DragDelta, instead each 
            'individual line is updated just in the shape layer's visual space
            With _DVM.Selection
                .RaisePropertyChanged("X1")
                .RaisePropertyChanged("Y1")
                .RaisePropertyChanged("X2")
                .RaisePropertyChanged("Y2")
            End With
        End Sub
        ''' <summary>
        ''' Lines are matched by the Type string "Line". Every DesignerItem's DataContext must be a
        ''' DrawingObject, or DirectCast throws. The set is re-queried on every drag event.
        ''' </summary>
        Protected Function GetSelectedUnlockedLines() As IEnumerable(Of DesignerItem)
            Return _Designer.GetVisualDescendents(Of DesignerItem)().Select(Function(di) New With {.di = di, .DObj = DirectCast(di.DataContext, DrawingObject)}).Where(Function(a) a.DObj.Type = "Line" AndAlso a.DObj.IsSelected AndAlso Not a.DObj.IsLocked).Select(Function(a) a.di)
        End Function
    End Class
End Namespace
