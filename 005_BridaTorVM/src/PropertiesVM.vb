''' <summary>
''' The properties pane: it edits the active drawing's selection.
''' </summary>
Public Class PropertiesVM
    Inherits ToolVM

    Public Const ToolContentId As String = "PropertiesTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Properties")
        ContentId = ToolContentId
        ' Positions and sizes are shown in the unit, so the selection announces them again.
        If mainVM IsNot Nothing Then AddHandler mainVM.PropertyChanged, Sub(s As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                                          If e.PropertyName = "Unit" AndAlso Drawing IsNot Nothing Then Drawing.Selection.RaisePropertyChanged(String.Empty)
                                                                      End Sub
    End Sub
End Class
