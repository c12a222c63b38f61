' Closes the about window when its button is clicked.
Imports System.Windows

Public Class AboutWindow
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
