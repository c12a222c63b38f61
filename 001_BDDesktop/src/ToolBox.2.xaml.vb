Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.VM

Public Class ToolBox
    ''' <summary>
    ''' This runs on every mouse move over a tool entry. The selected tool and the "SelectTool"
    ''' message both get the same DeepCopy result, with False as the tuple flag.
    ''' </summary>
    Private Sub StackPanel_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs)
        Dim sp As StackPanel = TryCast(sender, StackPanel)
        Dim model As DrawingObject = TryCast(sp.DataContext, DrawingObject)
        Dim o = model.DeepCopy
        Dim t As New Tuple(Of DrawingObject, Boolean)(o, False)
        ViewModelLocator.Main.ToolBox.SelectedTool = o
        Me.Cursor = Cursors.Cross
        Messenger.Default.Send(New Tuple(Of String, Object)("ToolBox", t), "SelectTool")
    End Sub
End Class
