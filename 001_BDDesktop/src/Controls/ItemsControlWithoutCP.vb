' Makes an ItemsControl wrap each item in a DesignerItem, but uses an item directly when it
' already is one.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
Public Class ItemsControlWithoutCP
    Inherits ItemsControl


    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New DesignerItem
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is DesignerItem
    End Function

End Class
End Namespace
