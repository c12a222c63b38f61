' Code-behind for the floating toolbox: the cursor becomes a horizontal resize arrow over the grid
' splitter and returns to the arrow on leaving, while the tree view's selection handler does
' nothing.
Imports System.Windows
Imports System.Windows.Input
Imports Xceed.Wpf.AvalonDock.Layout
Imports Xceed.Wpf.Toolkit.PropertyGrid.Commands

Public Class FloatingToolbox

    Private Sub GridSplitter_MouseEnter(sender As Object, e As MouseEventArgs)
        Cursor = Cursors.SizeWE
    End Sub

    Private Sub GridSplitter_MouseLeave(sender As Object, e As MouseEventArgs)
        Cursor = Cursors.Arrow
    End Sub

    Private Sub TreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

    End Sub
End Class
