''' <summary>
''' The action history pane: the undo stack of the active drawing.
''' </summary>
Public Class ActionHistoryVM
    Inherits ToolVM

    Public Const ToolContentId As String = "ActionHistoryTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Action History")
        ContentId = ToolContentId
    End Sub
End Class
