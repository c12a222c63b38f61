' Presents drawing tools in a list box and turns mouse and key input into tool actions sent
' through the MvvmLight messenger. A preview mouse-down records the pressed tool and point; a
' later move with the left button held starts a copy drag of a clone. Double-click adds a clone,
' Escape cancels drawing, and mouse-up either pans or cancels, depending on the toolbox view
' model's selected tool.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common
Imports BridaTor.VM

Partial Public Class ToolBox
	Inherits ListBox


    ''' <summary>
    ''' Cleared whenever a move arrives without the left button pressed, so a drag only starts while
    ''' the button stays down after the press.
    ''' </summary>
    Private dragStartPoint As Point? = Nothing
	''' <summary>
	''' Never reset after use, so later handlers see the last tool pressed.
	''' </summary>
	Private dragItem As DrawingObject = Nothing
	Private mItemSize As New Size(50, 50)


	Public Property ItemSize() As Size
		Get
			Return mItemSize
		End Get
		Set(ByVal value As Size)
			mItemSize = value
		End Set
	End Property

	Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
		MyBase.OnPreviewKeyDown(e)
		If e.Key = Key.Escape Then
			Messenger.Default.Send(Of ApplicationMessage)(New ApplicationMessage(ApplicationMessageType.CancelDrawing))
			' Clearing the selection removes the highlighted tool once drawing is cancelled.
			SelectedItem = Nothing
		End If
	End Sub

	Protected Overrides Sub OnPreviewMouseDown(e As MouseButtonEventArgs)
		MyBase.OnPreviewMouseDown(e)

        If TypeOf e.OriginalSource Is FrameworkElement Then
            Dim element As FrameworkElement = CType(e.OriginalSource, FrameworkElement)

            If TypeOf element.DataContext Is DrawingObject Then
                dragStartPoint = e.GetPosition(Me)
                dragItem = CType(element.DataContext, DrawingObject)
            End If
        End If

	End Sub

	Protected Overrides Sub OnMouseUp(e As System.Windows.Input.MouseButtonEventArgs)

		MyBase.OnMouseUp(e)

		Dim toolboxVM = ViewModelLocator.Main.ToolBox
		If toolboxVM.SelectedTool IsNot Nothing Then
			'a drag operation has ended.
			Messenger.Default.Send(Of ApplicationMessage(Of DrawingObject))(New ApplicationMessage(Of DrawingObject)(ApplicationMessageType.Pan, Nothing))
            Exit Sub
		End If

		' Reached when no tool is selected, so a plain release cancels any drawing in progress.
		Messenger.Default.Send(Of ApplicationMessage)(New ApplicationMessage(ApplicationMessageType.CancelDrawing))

	End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)

        MyBase.OnMouseMove(e)

        If e.LeftButton <> MouseButtonState.Pressed Then dragStartPoint = Nothing

		If dragStartPoint.HasValue AndAlso dragItem IsNot Nothing Then

			Dim dragObj As New DragObject() With {
				.DrawingObject = CType(dragItem.Clone(), DrawingObject)}

			' DoDragDrop blocks until the drop completes; a clone is passed so the toolbox's own
			' item is not handed to the drop target.
			DragDrop.DoDragDrop(Me, dragObj, DragDropEffects.Copy)

			e.Handled = True
		End If
	End Sub


    Private Sub ListBoxItem_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        ' Relies on dragItem from the preview mouse-down of the same click, so the added object is
        ' a clone of the double-clicked tool.
        Messenger.Default.Send(Of ApplicationMessage(Of DrawingObject))(New ApplicationMessage(Of DrawingObject)(ApplicationMessageType.AddObject, CType(dragItem.Clone(), DrawingObject)))

        UnselectAll()

        e.Handled = True

    End Sub
    Private Sub StackPanel_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs)
        Dim sp As StackPanel = TryCast(sender, StackPanel)
        Dim model As DrawingObject = TryCast(sp.DataContext, DrawingObject)
        ' Every preview move over a tool selects a fresh deep copy in the view model and
        ' broadcasts it under the "SelectTool" token paired with False.
        Dim o = model.DeepCopy
        Dim t As New Tuple(Of DrawingObject, Boolean)(o, False)
        ViewModelLocator.Main.ToolBox.SelectedTool = o
        Me.Cursor = Cursors.Cross
        Messenger.Default.Send(New Tuple(Of String, Object)("ToolBox", t), "SelectTool")
    End Sub
End Class


Public Class DragObject
    Public Property DrawingObject As DrawingObject
End Class
