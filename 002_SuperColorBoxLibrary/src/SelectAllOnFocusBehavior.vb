' Attaches to a TextBox so that its whole text is selected when it gains keyboard focus or
' captures the mouse. OnAttached and OnDetaching add and remove the same three handlers, so a
' detached behavior leaves no handler on the box.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interactivity
Imports System.Windows.Shapes

Public Class SelectAllOnFocusBehavior : Inherits Behavior(Of TextBox)
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler MyBase.AssociatedObject.GotKeyboardFocus, AddressOf Me.AssociatedObjectGotKeyboardFocus
        AddHandler MyBase.AssociatedObject.GotMouseCapture, AddressOf Me.AssociatedObjectGotMouseCapture
        AddHandler MyBase.AssociatedObject.PreviewMouseLeftButtonDown, AddressOf Me.AssociatedObjectPreviewMouseLeftButtonDown
    End Sub
    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        RemoveHandler MyBase.AssociatedObject.GotKeyboardFocus, AddressOf Me.AssociatedObjectGotKeyboardFocus
        RemoveHandler MyBase.AssociatedObject.GotMouseCapture, AddressOf Me.AssociatedObjectGotMouseCapture
        RemoveHandler MyBase.AssociatedObject.PreviewMouseLeftButtonDown, AddressOf Me.AssociatedObjectPreviewMouseLeftButtonDown
    End Sub
    Private Sub AssociatedObjectGotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        AssociatedObject.SelectAll()
    End Sub
    ''' <summary>
    ''' The box captures the mouse when a click starts inside it, so mouse entry also ends with
    ''' everything selected.
    ''' </summary>
    Private Sub AssociatedObjectGotMouseCapture(ByVal sender As Object, ByVal e As MouseEventArgs)
        AssociatedObject.SelectAll()
    End Sub
    ''' <summary>
    ''' A first click on an unfocused box takes focus itself and marks the event handled, so the
    ''' TextBox's own click handling does not place the caret and undo the selection. Clicks whose
    ''' source is an Ellipse are left unhandled so that element still receives them.
    ''' </summary>
    Private Sub AssociatedObjectPreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not AssociatedObject.IsKeyboardFocusWithin Then
            AssociatedObject.Focus()
            If Not TypeOf e.OriginalSource Is Ellipse Then
                e.Handled = True
            End If
        End If
    End Sub
End Class
