' Shows a drawing's data source in a grid and lets the user choose which rows are marked for
' printing. The grid columns are rebuilt from the view model's table in two cases: when the
' DataContext changes, and when a DataSourceChanged application message arrives through the
' MvvmLight messenger. Both paths need the DataContext to be a DataPreviewVM whose Drawing and
' DataSource are set. The toolbar buttons set SelectedForPrinting on every row and then give focus
' back to the grid. Ctrl+F moves into the search box, where Enter hands the text to the grid and
' Escape returns to the grid.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports BridaTor.VM
Imports BridaTor.Common
Imports GalaSoft.MvvmLight.Messaging

Public Class DataPreview

    ''' <summary>
    ''' Style that centers content vertically; its only setter is added at the end of the
    ''' constructor.
    ''' </summary>
    Dim VerticalCenterStyle As New Style

    Public Sub New()

        Me.InitializeComponent()

        ' CType fails with an exception if the new DataContext is not a DataPreviewVM, so this
        ' handler assumes only that view model type is ever assigned.
        AddHandler Me.DataContextChanged, Sub(d, e)
                                              If Me.DataContext IsNot Nothing Then
                                                  With CType(Me.DataContext, DataPreviewVM)
                                                      If .Drawing IsNot Nothing AndAlso .Drawing.DataSource IsNot Nothing Then
                                                          DG.GenerateColumns(.Drawing.DataSource.Table)
                                                      End If
                                                  End With
                                              End If
                                          End Sub

        ' Registered with Me as the recipient; every ApplicationMessageType message reaches this
        ' handler, and all but DataSourceChanged are ignored.
        Messenger.Default.Register(Of ApplicationMessageType)(
               Me,
               Sub(m)
                   If m = ApplicationMessageType.DataSourceChanged Then
                       If Me.DataContext IsNot Nothing Then
                           With CType(Me.DataContext, DataPreviewVM)
                               If .Drawing IsNot Nothing AndAlso .Drawing.DataSource IsNot Nothing Then
                                   DG.GenerateColumns(.Drawing.DataSource.Table)
                               End If
                           End With
                       End If
                   End If
               End Sub)

        VerticalCenterStyle.Setters.Add(New Setter(VerticalAlignmentProperty, VerticalAlignment.Center))

    End Sub

    Private Sub UserControl_KeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl state is read from the keyboard directly, because e.Key only reports the F key
        ' itself.
        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            ' Skipped when the search box already has keyboard focus, so Ctrl+F typed there does
            ' nothing further.
            If e.Key = Key.F AndAlso Not SearchBox.IsKeyboardFocused Then
                SearchBox.Focus()
            End If
        End If
    End Sub

    Private Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        Dim vm As DataPreviewVM = DirectCast(Me.DataContext, DataPreviewVM)

        If e.Key = Key.Escape Then
            DG.Focus()
        ElseIf e.Key = Key.Enter Then
            ' The search only runs on Enter, not as each character is typed.
            DG.SearchText = SearchBox.Text
        End If

    End Sub

    ''' <summary>
    ''' The cell is found through its content's visual parent; when the column has no generated
    ''' content for the item, for example a row that is not realized, the result is Nothing.
    ''' </summary>
    Public Function GetDataGridCell(cellInfo As DataGridCellInfo) As DataGridCell
        Dim cellContent = cellInfo.Column.GetCellContent(cellInfo.Item)
        If cellContent IsNot Nothing Then
            Return CType(cellContent.Parent, DataGridCell)
        End If
        Return Nothing
    End Function

    Private Sub SelectAll_Click(sender As Object, e As RoutedEventArgs)
        With DirectCast(Me.DataContext, DataPreviewVM)
            If .Drawing IsNot Nothing AndAlso .Drawing.DataSource IsNot Nothing AndAlso .Drawing.DataSource.Table IsNot Nothing Then
                ' Walks the rows by index through the table's typed indexer; an empty table leaves
                ' the loop with nothing to do.
                For x As Integer = 0 To .Drawing.DataSource.Table.Rows.Count - 1
                    .Drawing.DataSource.Table(x).SelectedForPrinting = True
                Next
            End If
        End With
        DG.Focus()
    End Sub

    Private Sub SelectNone_Click(sender As Object, e As RoutedEventArgs)
        With DirectCast(Me.DataContext, DataPreviewVM)
            If .Drawing IsNot Nothing AndAlso .Drawing.DataSource IsNot Nothing AndAlso .Drawing.DataSource.Table IsNot Nothing Then
                For x As Integer = 0 To .Drawing.DataSource.Table.Rows.Count - 1
                    .Drawing.DataSource.Table(x).SelectedForPrinting = False
                Next
            End If
        End With
        DG.Focus()
    End Sub

    Private Sub SelectAlternate_Click(sender As Object, e As RoutedEventArgs)
        ' Starts as True, so the first row is always selected; with five rows, rows 0, 2 and 4 are
        ' selected and rows 1 and 3 are cleared.
        Dim selected As Boolean = True
        With DirectCast(Me.DataContext, DataPreviewVM)
            If .Drawing IsNot Nothing AndAlso .Drawing.DataSource IsNot Nothing AndAlso .Drawing.DataSource.Table IsNot Nothing Then
                For x As Integer = 0 To .Drawing.DataSource.Table.Rows.Count - 1
                    .Drawing.DataSource.Table(x).SelectedForPrinting = selected
                    selected = Not selected
                Next
            End If
        End With
        DG.Focus()
    End Sub

    Private Sub DG_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        ' Row headers are 1-based: the row at index 0 shows "1".
        e.Row.Header = (e.Row.GetIndex() + 1).ToString()
    End Sub

    Private Sub SearchBox_GotFocus(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub SearchBox_LostFocus(sender As Object, e As RoutedEventArgs)

    End Sub
    Private Sub SearchToolbar_Loaded(sender As Object, e As RoutedEventArgs)

        Dim toolBar As ToolBar = TryCast(sender, ToolBar)
        ' Template parts are looked up by name; the Nothing checks let toolbars whose template
        ' lacks them pass through unchanged. Hiding OverflowGrid removes the overflow button, and
        ' the zero margin makes the main panel fill the bar.
        Dim overflowGrid = TryCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then
            overflowGrid.Visibility = Visibility.Collapsed
        End If

        Dim mainPanelBorder = TryCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then
            mainPanelBorder.Margin = New Thickness(0)
        End If

    End Sub

End Class
