' Items are wrapped in ReadonlyDesignerItem containers instead of the default ContentPresenter,
' and items already of that type serve as their own containers.
Imports System.Windows
Imports System.Windows.Controls

Public Class ItemsControlWithoutCP2
    Inherits ItemsControl

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New ReadonlyDesignerItem
    End Function
    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is ReadonlyDesignerItem
    End Function

End Class
