' Code-behind for choosing a data source and dragging its columns onto a drawing. Three inputs
' start loading the data: a double-click on a table, F5 in the query box, and the execute button.
' Each runs the DataSource view model's GetDataAsyncCommand under a wait cursor, and only when the
' command can execute. A mouse press on an entry in the column list starts a copy drag carrying a
' new drawing object that refers to the field by name. GetDataFromListBox turns the pressed point
' into the list item under it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports BridaTor.VM

Public Class DataSourceSelector

    ''' <summary>
    ''' Set to the press position relative to lstColumns on each mouse press in the list.
    ''' </summary>
    Private dragStartPoint As System.Windows.Point? = Nothing

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub lstTables_MouseDoubleClick(sender As Object, e As RoutedEventArgs) Handles lstTables.MouseDoubleClick

        ' DirectCast throws if DataContext is some other type; a Nothing DataContext passes and is
        ' caught by the check below.
        Dim vm As DataSource = DirectCast(DataContext, DataSource)
        If vm IsNot Nothing Then
            ' The wait cursor lasts until the Using block ends, which is when Execute returns.
            Using New WaitCursor
                If vm.GetDataAsyncCommand.CanExecute(Nothing) Then
                    vm.GetDataAsyncCommand.Execute(Nothing)
                End If
            End Using
        End If

    End Sub

    Private Sub txtQuery_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        ' Alt combinations arrive as Key.System with the real key in SystemKey, so this picks the
        ' key actually pressed.
        Dim key = If(e.Key = Input.Key.System, e.SystemKey, e.Key)

        Select Case key
            Case Key.LeftShift, Key.RightShift, Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt, Key.LWin, Key.RWin
                'Ignore if the current key is Ctrl, Shift, Alt, or Windows.
                'Windows key is especially important to ignore in this event, due
                'to the fact that Windows+D is the hotkey to restore the desktop from
                'an application.
            Case Else
                ' F5 is acted on only without modifiers; Ctrl+F5 or Shift+F5 fall through
                ' untouched.
                If Keyboard.Modifiers = ModifierKeys.None Then
                    Select Case key
                        'If something else is pressed with no modifiers... handle that here.
                        Case Key.F5
                            Dim vm As DataSource = DirectCast(DataContext, DataSource)
                            If vm IsNot Nothing Then
                                Using New WaitCursor
                                    If vm.GetDataAsyncCommand.CanExecute(Nothing) Then
                                        vm.GetDataAsyncCommand.Execute(Nothing)
                                    End If
                                End Using
                                ' The key is marked handled only when a view model was present to
                                ' run the command.
                                e.Handled = True
                            End If
                    End Select
                End If
        End Select

    End Sub

    Private Sub optTables_Checked(sender As Object, e As RoutedEventArgs) Handles optTables.Checked
        ' When the tables option is checked, the previously selected table is scrolled into view;
        ' SelectedIndex is -1 when nothing is selected.
        If lstTables.SelectedIndex >= 0 Then
            lstTables.ScrollIntoView(lstTables.SelectedItem)
        End If
    End Sub

    Private Sub ListBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        dragStartPoint = e.GetPosition(lstColumns)

        Dim item = GetDataFromListBox(lstColumns, e.GetPosition(lstColumns))

        ' Only DataRowView items are dragged, and their rows are expected to be QuerySchemaRow
        ' rows describing one result column each.
        If item IsNot Nothing AndAlso TypeOf item Is System.Data.DataRowView Then

            Dim schemaRow As dsImport.QuerySchemaRow = CType(CType(item, DataRowView).Row, dsImport.QuerySchemaRow)

            ' The type is compared by its name string, so only byte-array columns become images.
            If schemaRow.Type = "System.Byte[]" Then

                ' For a column named Photo the image Source becomes "[@Photo]".
                Dim imageObj As New BridaTor.VM.Image() With {.Source = "[@" & schemaRow.Name & "]"}
                DragDrop.DoDragDrop(Me, New DragObject() With {.DrawingObject = imageObj}, DragDropEffects.Copy)

            Else

                ' The label's printed Text is the field reference "[@Name]", while the designer
                ' shows the plain column name.
                Dim labelObj As New BridaTor.VM.Label() With {.SameAsDesignerText = False, .Text = "[@" & schemaRow.Name & "]", .DesignerText = schemaRow.Name}
                DragDrop.DoDragDrop(Me, New DragObject() With {.DrawingObject = labelObj}, DragDropEffects.Copy)

            End If

            ' Marks the press handled once a drag has been started from it.
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' Hit-tests the point and climbs the visual tree until ItemContainerGenerator recognises an
    ''' item container, then returns that container's item. Returns Nothing when the point hits
    ''' nothing or the climb reaches the ListBox itself.
    ''' </summary>
    Private Shared Function GetDataFromListBox(ByVal source As ListBox, ByVal point As Point) As Object
        Dim element = TryCast(source.InputHitTest(point), UIElement)

        If element IsNot Nothing Then

            Dim data = DependencyProperty.UnsetValue
            While data Is DependencyProperty.UnsetValue

                ' ItemFromContainer gives UnsetValue for any element that is not an item
                ' container, which keeps the loop climbing.
                data = source.ItemContainerGenerator.ItemFromContainer(element)

                If data Is DependencyProperty.UnsetValue Then
                    element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
                End If

                ' Reaching the list itself means the press was on empty space or list chrome
                ' rather than an item.
                If element Is source Then Return Nothing
            End While

            If data IsNot DependencyProperty.UnsetValue Then Return data
        End If

        Return Nothing
    End Function

    Private Sub btnExecuteQuery_Click(sender As Object, e As RoutedEventArgs)

        Dim vm As DataSource = DirectCast(DataContext, DataSource)
        If vm IsNot Nothing Then
            Using New WaitCursor
                If vm.GetDataAsyncCommand.CanExecute(Nothing) Then
                    vm.GetDataAsyncCommand.Execute(Nothing)
                End If
            End Using
            ' Marked handled only when a view model was present to run the command.
            e.Handled = True
        End If

    End Sub

End Class
