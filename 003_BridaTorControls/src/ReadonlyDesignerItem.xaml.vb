' Declares a read-only designer item as a content control that takes its default style by its own
' type and expects a PART_ContentPresenter template part.
Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM

<TemplatePart(Name:="PART_ContentPresenter", Type:=GetType(ContentPresenter))>
Partial Public Class ReadonlyDesignerItem
    Inherits ContentControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ReadonlyDesignerItem), New FrameworkPropertyMetadata(GetType(ReadonlyDesignerItem)))
    End Sub

End Class
