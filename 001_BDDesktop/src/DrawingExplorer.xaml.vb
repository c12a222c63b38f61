' Code-behind for a tree of a drawing's layers and objects: double-click or F2 renames an item in
' place, and a pending selection change picks the drawing's active and selected layer. Both input
' handlers find the MultiSelectTreeViewItem, either directly or from a template element inside it,
' and hand it to ToggleEdit. ToggleEdit swaps a TextBlock for a TextBox in the item's header
' template, so it relies on that template's child order. An edit ends on Enter, Escape or focus
' loss, or when ToggleEdit is called again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common
Imports BridaTor.VM

''' <summary>
''' Interaction logic for DrawingExplorer.xaml
''' </summary>
Partial Public Class DrawingExplorer

    Private Sub TreeViewItem_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Late-bound comparison; a bubbled double-click reaching an enclosing item with different
        ' data is ignored, so only the item actually clicked toggles.
        If sender.DataContext Is e.OriginalSource.DataContext Then

            'TreeViewItem ?
            If TypeOf e.OriginalSource Is MultiSelectTreeViewItem Then
                ToggleEdit(e.OriginalSource)
                Return
            End If

            'DataTemplate ?
            Dim ancestor = CType(e.OriginalSource, FrameworkElement).GetVisualAncestor(GetType(MultiSelectTreeViewItem))
            If ancestor IsNot Nothing Then
                ToggleEdit(ancestor)
            End If
        End If
    End Sub

    Private Sub TreeViewItem_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' PreviewKeyDown tunnels through every ancestor item, and this check leaves only the item
        ' that itself has focus to react.
        If sender Is e.OriginalSource Then

            If e.Key = Input.Key.F2 Then

                'TreeViewItem ?
                If TypeOf e.OriginalSource Is MultiSelectTreeViewItem Then
                    ToggleEdit(e.OriginalSource)
                    Return
                End If

                'DataTemplate ?
                Dim ancestor = CType(e.OriginalSource, FrameworkElement).GetVisualAncestor(GetType(MultiSelectTreeViewItem))
                If ancestor IsNot Nothing Then
                    ToggleEdit(ancestor)
                    Exit Sub
                End If
            End If
        End If
    End Sub

    Private Sub ToggleEdit(tvi As MultiSelectTreeViewItem)
        ' Only layers and drawing objects can be renamed; other nodes, such as the FRONT and BACK
        ' group items, are ignored.
        If TypeOf tvi.DataContext Is Layer Or TypeOf tvi.DataContext Is DrawingObject Then
            ' If the item's template has no PART_Header, nothing happens.
            Dim cp As ContentPresenter = CType(tvi.Template.FindName("PART_Header", tvi), ContentPresenter)

            If cp IsNot Nothing Then

                ' Retrieve DataTemplate elements
                Dim headerGrid As Grid = VisualTreeHelper.GetChild(cp, 0)
                Dim aTextBlock As TextBlock = VisualTreeHelper.GetChild(headerGrid, 1)
                Dim aTextBox As TextBox = VisualTreeHelper.GetChild(headerGrid, 2)

                ' A collapsed TextBox means no edit is running, so this call starts one; otherwise
                ' it ends the current edit.
                If aTextBox.Visibility = Windows.Visibility.Collapsed Then

                    ' Save current name
                    If TypeOf tvi.DataContext Is Layer Then
                        ' Tag keeps the pre-edit name for Escape: the shown text for a layer, the
                        ' Name property for a drawing object.
                        aTextBox.Tag = aTextBlock.Text
                    Else
                        aTextBox.Tag = CType(tvi.DataContext, DrawingObject).Name
                    End If

                    aTextBox.Visibility = Windows.Visibility.Visible
                    aTextBlock.Visibility = Windows.Visibility.Collapsed

                    ' Focus comes before SelectAll so the first keystroke replaces the whole name.
                    aTextBox.Focus()
                    aTextBox.SelectAll()

                    ' Each edit's two handlers take themselves off when it ends, so they never
                    ' pile up over repeated edits.
                    Dim onKeyDown As Input.KeyEventHandler = Nothing
                    Dim onLostFocus As RoutedEventHandler = Nothing
                    onKeyDown = Sub(sender2, e2)
                                    If e2.Key = Input.Key.Enter Then
                                        aTextBlock.Visibility = Windows.Visibility.Visible
                                        aTextBox.Visibility = Windows.Visibility.Collapsed
                                    ElseIf e2.Key = Input.Key.Escape Then ' Cancel
                                        ' Escape restores the saved name before hiding the box;
                                        ' Enter hides it and keeps the typed text.
                                        aTextBox.Text = aTextBox.Tag
                                        aTextBlock.Visibility = Windows.Visibility.Visible
                                        aTextBox.Visibility = Windows.Visibility.Collapsed
                                    Else
                                        ' Ordinary typing keys return here, so both handlers stay
                                        ' attached while the user edits.
                                        Return
                                    End If
                                    RemoveHandler aTextBox.KeyDown, onKeyDown
                                    RemoveHandler aTextBox.LostFocus, onLostFocus
                                End Sub
                    AddHandler aTextBox.KeyDown, onKeyDown

                    ' Losing focus ends the edit like Enter, keeping the typed text.
                    onLostFocus = Sub(sender, e)
                                      aTextBlock.Visibility = Windows.Visibility.Visible
                                      aTextBox.Visibility = Windows.Visibility.Collapsed
                                      RemoveHandler aTextBox.KeyDown, onKeyDown
                                      RemoveHandler aTextBox.LostFocus, onLostFocus
                                  End Sub
                    AddHandler aTextBox.LostFocus, onLostFocus

                Else
                    ' Force update
                    aTextBlock.Visibility = Windows.Visibility.Visible
                    ' A second toggle while editing just swaps visibility back, keeping the typed
                    ' text.
                    aTextBox.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the item about to be selected to a layer and makes it active for its side and selected.
    ''' For example, picking an object in back layer L2 sets ActiveLayerBack and SelectedLayer to L2
    ''' and leaves ActiveLayer alone.
    ''' </summary>
    Private Sub MultiSelectTreeView_PreviewSelectionChanged(sender As Object, e As PreviewSelectionChangedEventArgs)

        ' DataContext must be an ExplorerVM or DirectCast throws; with no drawing open, selection
        ' changes nothing here.
        Dim currentDrawing As DrawingVM = DirectCast(DataContext, ExplorerVM).Drawing
        If currentDrawing Is Nothing Then Exit Sub

        Dim targetLayer As Layer = Nothing

        ' The drawing's own root node selects no layer.
        If Not TypeOf e.Item Is DrawingVM Then
            If TypeOf e.Item Is Layer Then
                targetLayer = e.Item
            ElseIf TypeOf e.Item Is DrawingObject Then
                ' An object maps to the first layer whose Children contain it; if none does, no
                ' layer changes.
                targetLayer = currentDrawing.Layers.FirstOrDefault(Function(l) l.Children.Contains(e.Item))
            ElseIf TypeOf e.Item Is TreeViewItem AndAlso e.Item.Header.ToString() = "FRONT" Then
                targetLayer = currentDrawing.ActiveLayer
            ElseIf TypeOf e.Item Is TreeViewItem AndAlso e.Item.Header.ToString() = "BACK" Then
                targetLayer = currentDrawing.ActiveLayerBack
            End If
        End If

        If targetLayer IsNot Nothing Then
            ' IsFront decides which of the two active-layer slots is set; SelectedLayer is set
            ' either way.
            If targetLayer.IsFront Then
                currentDrawing.ActiveLayer = targetLayer
            Else
                currentDrawing.ActiveLayerBack = targetLayer
            End If
            currentDrawing.SelectedLayer = targetLayer
        End If

    End Sub
End Class
