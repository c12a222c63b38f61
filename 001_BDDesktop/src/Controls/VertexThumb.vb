Imports BD_Desktop.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports BridaTor.VM
Namespace Controls
    ''' <summary>
    ''' Drags one end point of each selected, unlocked line. The model is updated live on every
    ''' delta, without an adorner.
    ''' </summary>
    Public Class VertexThumb
        Inherits ThumbBase

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        '''     Indicates if vertex is the start or the end vertex of a line element.
        ''' </summary>
        Private _IsStart As Boolean
        ''' <summary>
        ''' True moves X1/Y1; False moves X2/Y2.
        ''' </summary>
        Property IsStart As Boolean
            Get
                Return _IsStart
            End Get
            Set(value As Boolean)
                _IsStart = value
            End Set
        End Property

        ''' <summary>
        '''     Called when the Thumb has started to be dragged.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)

            MyBase.OnDragStarted(sender, e)

            ' Focus() has no effect on a non-focusable element, so Focusable is set first.
            Focusable = True
            Focus()
        End Sub

        ''' <summary>
        '''     Called when the Thumb is dragging.
        ''' </summary>
        ''' <param name="sender">The control.</param>
        ''' <param name="e">The event args.</param>
        Protected Overrides Sub OnDragDelta(sender As Object, e As DragDeltaEventArgs)

            MyBase.OnDragDelta(sender, e)

            ' HorizontalChange and VerticalChange are the step since the last event, so they are
            ' added on every delta. This applies to every selected, unlocked Line, not only the
            ' one under this thumb.
            For Each drobj As DrawingObject In _DVM.Selection.CurrentSelection
                If Not drobj.IsLocked AndAlso TypeOf drobj Is Line Then

                    With CType(drobj, Line)
                        ' change position and size inside shape layer space, not designer canvas
                        If IsStart Then
                            .X1 += e.HorizontalChange
                            .Y1 += e.VerticalChange
                        Else
                            .X2 += e.HorizontalChange
                            .Y2 += e.VerticalChange
                        End If
                    End With

                End If
            Next

        End Sub

    End Class
End Namespace
