Imports BridaTor.VM

Partial Public Class PageSetup

    ''' <summary>
    ''' The units list changes the program's unit through the main window's command.
    ''' </summary>
    Private Sub Units_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 AndAlso ViewModelLocator.Main.ChangeUnitCommand.CanExecute(e.AddedItems(0)) Then
            ViewModelLocator.Main.ChangeUnitCommand.Execute(e.AddedItems(0))
        End If
    End Sub

End Class
