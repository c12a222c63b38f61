' A text box with an autocomplete popup of functions, variables and data columns. Ctrl+Space
' clears the filter, refills the list, places the popup beside the caret and focuses the first
' entry. Key presses and mouse releases inside the list are previewed here. Enter, Tab or a click
' inserts the selected entry's name at the caret, or the typed filter text when nothing is
' selected, and then returns focus to the box. Escape only closes the popup. The list is also
' refilled whenever the active drawing changes.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class VariablesListTextBox
    Inherits TextBox

    ''' <summary>
    ''' One popup and one list are created per box and reused for every opening.
    ''' </summary>
    Private POP As New Primitives.Popup
    Private LST As New VariablesListTextBoxPopup

    Public Sub New()
        MyBase.New

        Me.InitializeComponent()
        CreatePopup()

        ' Refills the list when the active drawing changes, so the data columns match the new
        ' drawing's data source. The view model holds the handler weakly, so a discarded box can
        ' still be collected.
        System.ComponentModel.PropertyChangedEventManager.AddHandler(BridaTor.VM.ViewModelLocator.Main, Sub(sender, e)
                                                                              If e.PropertyName = "ActiveDrawing" Then
                                                                                  LST.FillDropDownItems()
                                                                              End If
                                                                          End Sub, "ActiveDrawing")

    End Sub

    Private Sub CreatePopup()

        Me.POP.PlacementTarget = Me
        Me.POP.IsOpen = False
        ' With StaysOpen False, a click outside the popup closes it.
        Me.POP.StaysOpen = False
        Me.POP.Focusable = False
        Me.POP.Child = Me.LST
        Me.POP.Height = 100
        Me.POP.Width = 200

        AddHandler Me.LST.PreviewKeyDown, AddressOf Me.POP_PreviewKeyDown
        AddHandler Me.LST.PreviewMouseUp, AddressOf Me.POP_PreviewMouseUp

    End Sub

    Private Sub POP_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        Me.POP.IsOpen = False
        ' Text is inserted at the caret; any selected text in the box is kept rather than
        ' replaced.
        Dim Index As Integer = Me.CaretIndex

        Dim TXT As String = ""
        If Me.LST.List.SelectedItem IsNot Nothing Then
            TXT = CType(Me.LST.List.SelectedItem, DropDownItem).Name
        Else
            TXT = Me.LST.Filter.Text
        End If

        Me.Text = Me.Text.Insert(Index, TXT)
        ' Assigning Text moves the caret, so it is set back to just past the inserted text.
        ' Example: text "ab", caret 1, inserting "[@X]" gives "a[@X]b" with the caret at 5.
        Me.CaretIndex = Index + TXT.Length
        Me.Focus()
        e.Handled = True

    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)

        If (Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) OrElse Input.Keyboard.IsKeyDown(Input.Key.RightCtrl)) Then
            If e.Key = Input.Key.Space Then

                'open popup
                Me.LST.Filter.Text = ""
                Me.LST.FillDropDownItems()
                ' The popup is anchored to the character box at the caret, shifted 200 units to
                ' the right.
                Dim placement As Rect = Me.GetRectFromCharacterIndex(Me.CaretIndex)
                placement.X += 200
                Me.POP.PlacementRectangle = placement
                Me.POP.IsOpen = True

                Me.LST.List.SelectedIndex = 0
                Me.LST.List.ScrollIntoView(Me.LST.List.SelectedItem)

                ' ContainerFromItem gives Nothing if the list has not generated a container for
                ' the item yet, and focus is then left unchanged.
                Dim LBI As ListBoxItem = CType(Me.LST.List.ItemContainerGenerator.ContainerFromItem(Me.LST.List.SelectedItem), ListBoxItem)

                If LBI IsNot Nothing Then LBI.Focus()

            End If
        End If

    End Sub

    Private Sub POP_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then
            Me.POP.IsOpen = False
            Me.Focus()
            ' Marking the key handled keeps it from reaching the list.
            e.Handled = True
        ElseIf e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Tab Then
            Me.POP.IsOpen = False
            Dim Index As Integer = Me.CaretIndex

            Dim TXT As String = ""
            If Me.LST.List.SelectedItem IsNot Nothing Then
                TXT = CType(Me.LST.List.SelectedItem, DropDownItem).Name
            Else
                TXT = Me.LST.Filter.Text
            End If

            Me.Text = Me.Text.Insert(Index, TXT)
            Me.CaretIndex = Index + TXT.Length
            Me.Focus()
            ' For Tab, marking it handled also stops focus from moving on.
            e.Handled = True
        End If
    End Sub

End Class
