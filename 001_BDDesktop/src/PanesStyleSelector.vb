Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM

''' <summary>
''' Represents a style selector for panes
''' </summary>
Public Class PanesStyleSelector
    Inherits StyleSelector

    ''' <summary>
    ''' Tools Style
    ''' </summary>
    Public Property ToolStyle As System.Windows.Style

    ''' <summary>
    ''' Drawing Style
    ''' </summary>
    Public Property DrawingStyle As System.Windows.Style

    ''' <summary>
    ''' Select a Style
    ''' </summary>
    Public Overrides Function SelectStyle(item As Object, container As DependencyObject) As System.Windows.Style

        ' The checks run in order, so a view-model that matches both types gets the tool style.
        If TypeOf item Is ToolVM Then

            Return ToolStyle

        ElseIf TypeOf item Is DrawingVM Then

            Return DrawingStyle

        End If

        ' Any other pane type falls back to the base selector, which returns no style.
        Return MyBase.SelectStyle(item, container)

    End Function

End Class
