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

    ''' <summary>
    ''' Positions and sizes are shown in the unit, so the selection announces them again.
    ''' </summary>
    Protected Overrides Sub OnUnitChanged()
        If Drawing IsNot Nothing Then Drawing.Selection.RaisePropertyChanged(String.Empty)
    End Sub
End Class
