Imports System.Windows.Controls

''' <summary>
''' The small button beside a property editor that opens the expression binding editor. Placed in
''' a LabelControlGrid right after its editor, it shares the editor's row in the third column. Its
''' Command and CommandParameter (the property name) are set where it is placed.
''' </summary>
Public Class ExpressionEditorButton
    Inherits Button

    Public Sub New()
        Content = "fx"
        ToolTip = "Edit expression binding"
        Padding = New Windows.Thickness(4, 0, 4, 0)
        Margin = New Windows.Thickness(2, 1, 0, 1)
    End Sub
End Class
