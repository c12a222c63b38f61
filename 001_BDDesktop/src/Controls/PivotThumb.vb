' Lets the user drag the pivot point of each selected, unlocked drawing object at once. Drag start
' flags each model as pivot editing and gives its PivotThumb a PivotAdorner preview, deltas move
' only those previews, and completion clears the flags and commits the offset to PivotX and
' PivotY. The adorner field on each item's thumb is the state the three handlers share.
Imports BD_Desktop.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports BridaTor.VM
Namespace Controls
    Public Class PivotThumb
        Inherits ThumbBase


        Const ROTATION_HANDLE_OFFSET = 15

        ''' <summary>
        ''' Set only from drag start to completion and Nothing otherwise, which the delta and
        ''' completion handlers check before use.
        ''' </summary>
        Private _Adorner As PivotAdorner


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

            ' Items with no PivotThumb in their visual tree get no adorner and are skipped later,
            ' though completion still clears their editing flag.
            For Each di In GetSelectedUnlockedDesignerItems()
                Dim thumb = di.GetVisualDescendent(Of PivotThumb)()
                If thumb IsNot Nothing Then
                    Dim _drobj As DrawingObject = di.DataContext
                    _drobj.SetIsUserTransforming(BridaTor.VM.ManipulationModes.PivotEditing, True)
                    thumb._Adorner = New PivotAdorner(_IC, thumb, _drobj.Size.ToSize, New Point(_drobj.PivotX, _drobj.PivotY), di.GetRenderTransformAsClone, _DVM.Zoom)
                End If
            Next

        End Sub


        ''' <summary>
        '''     Called when the Thumb is dragging.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)

            MyBase.OnDragDelta(sender, e)

            ' Mouse position relative to parent.
            Dim _mousePos As Point = Mouse.GetPosition(_DesignerItem)
            ' One offset, measured in the dragged thumb's own item space, moves every selected
            ' pivot; e.g. a press at (10,10) and a move to (25,4) give (15,-6) for all of them.
            Dim _delta As Vector = _mousePos - MouseDownPosDI

            For Each di In GetSelectedUnlockedDesignerItems()
                ' Only rectangular objects get a live preview, but other types still have their
                ' pivot shifted on completion.
                If TypeOf di.DataContext Is RectangularObject Then
                    Dim thumb = di.GetVisualDescendent(Of PivotThumb)()
                    If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                        thumb._Adorner.UpdateTranslation(_delta.X, _delta.Y)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        '''     Called when the Thumb has been dragged.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)

            ' Mouse position relative to parent.
            Dim _mousePos As Point = Mouse.GetPosition(_DesignerItem)
            Dim _delta As Vector = _mousePos - MouseDownPosDI

            For Each di In GetSelectedUnlockedDesignerItems()
                Dim _drobj As DrawingObject = di.DataContext
                _drobj.SetIsUserTransforming(BridaTor.VM.ManipulationModes.PivotEditing, False)

                Dim thumb = di.GetVisualDescendent(Of PivotThumb)()
                If thumb IsNot Nothing AndAlso thumb._Adorner IsNot Nothing Then
                    ' The model changes only when the drag wasn't cancelled and actually moved, so
                    ' a plain click leaves the pivot as it was.
                    If Not e.Canceled AndAlso _DragSessionHasDelta Then
                        _drobj.PivotX += _delta.X
                        _drobj.PivotY += _delta.Y
                        ' Runs after the pivot shift so the item's location is corrected for the
                        ' new pivot.
                        di.AdjustLocationAfterPivotShift(_Designer)
                    End If
                    thumb._Adorner.Destroy()
                    thumb._Adorner = Nothing
                End If

            Next

            ' Raised once for the whole selection after all models are updated, so bindings on it
            ' refresh.
            With _DVM.Selection
                .RaisePropertyChanged("PivotX")
                .RaisePropertyChanged("PivotY")
            End With

        End Sub

    End Class
End Namespace
