''' <summary>
''' The drawing explorer pane: the layers and objects of the active drawing.
''' </summary>
Public Class ExplorerVM
    Inherits ToolVM

    Public Const ToolContentId As String = "ExplorerTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Explorer")
        ContentId = ToolContentId
    End Sub
End Class
