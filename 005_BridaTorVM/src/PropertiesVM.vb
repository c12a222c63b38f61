''' <summary>
''' The properties pane: it edits the active drawing's selection.
''' </summary>
Public Class PropertiesVM
    Inherits ToolVM

    Public Const ToolContentId As String = "PropertiesTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Properties")
        ContentId = ToolContentId
    End Sub
End Class
