' Closes the new-drawing dialog with a result: OK or double-clicking a list entry confirms, Cancel
' declines.
Imports System.Windows

Public Class NewDrawingWindow
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub ListBox_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        DialogResult = True
    End Sub
End Class
