' Stand-in for the MultiSelectTreeView library: a tree whose items can be selected together. A
' click selects one item; Ctrl+click adds an item to the selection or takes it out. Each item keeps
' its state in IsSelected, and PreviewSelectionChanged tells of an item before it is selected.
' The items are TreeViewItems, so they show with the TreeViewItem template (its header part is
' PART_Header).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace System.Windows.Controls

    Public Class PreviewSelectionChangedEventArgs
        Inherits EventArgs

        Public Sub New(item As Object)
            Me.Item = item
        End Sub

        ''' <summary>The item about to be selected: the data item, or the tree item itself when it has none.</summary>
        Public ReadOnly Property Item As Object

    End Class

    Public Class MultiSelectTreeView
        Inherits ItemsControl

        Public Event PreviewSelectionChanged As EventHandler(Of PreviewSelectionChangedEventArgs)

        Shared Sub New()
            ' A scrolling list of items inside a border.
            Dim l_Presenter As New FrameworkElementFactory(GetType(ItemsPresenter))
            Dim l_Scroll As New FrameworkElementFactory(GetType(ScrollViewer))
            l_Scroll.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty, ScrollBarVisibility.Auto)
            l_Scroll.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Auto)
            l_Scroll.SetValue(Control.PaddingProperty, New TemplateBindingExtension(Control.PaddingProperty))
            l_Scroll.AppendChild(l_Presenter)
            Dim l_Border As New FrameworkElementFactory(GetType(Border))
            l_Border.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
            l_Border.SetValue(Border.BorderBrushProperty, New TemplateBindingExtension(Control.BorderBrushProperty))
            l_Border.SetValue(Border.BorderThicknessProperty, New TemplateBindingExtension(Control.BorderThicknessProperty))
            l_Border.AppendChild(l_Scroll)
            TemplateProperty.OverrideMetadata(GetType(MultiSelectTreeView), New FrameworkPropertyMetadata(New ControlTemplate(GetType(MultiSelectTreeView)) With {.VisualTree = l_Border}))
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New MultiSelectTreeViewItem
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is MultiSelectTreeViewItem
        End Function

        ''' <summary>A click on an item: selects it alone, or with toggle adds or removes it.</summary>
        Friend Sub SelectFromClick(clicked As MultiSelectTreeViewItem, toggle As Boolean)
            If toggle AndAlso clicked.IsSelected Then
                clicked.SetCurrentValue(TreeViewItem.IsSelectedProperty, False)
                Exit Sub
            End If
            RaiseEvent PreviewSelectionChanged(Me, New PreviewSelectionChangedEventArgs(ItemOf(clicked)))
            If Not toggle Then
                For Each l_Item In AllItems(Me)
                    If l_Item IsNot clicked AndAlso l_Item.IsSelected Then l_Item.SetCurrentValue(TreeViewItem.IsSelectedProperty, False)
                Next
            End If
            clicked.SetCurrentValue(TreeViewItem.IsSelectedProperty, True)
        End Sub

        Private Shared Function ItemOf(container As MultiSelectTreeViewItem) As Object
            Dim l_Owner = ItemsControl.ItemsControlFromItemContainer(container)
            If l_Owner Is Nothing Then Return container
            Dim l_Item = l_Owner.ItemContainerGenerator.ItemFromContainer(container)
            Return If(l_Item Is DependencyProperty.UnsetValue, container, l_Item)
        End Function

        ''' <summary>Every tree item made so far, at any depth.</summary>
        Private Shared Iterator Function AllItems(parent As ItemsControl) As IEnumerable(Of MultiSelectTreeViewItem)
            For I = 0 To parent.Items.Count - 1
                Dim l_Item = TryCast(parent.ItemContainerGenerator.ContainerFromIndex(I), MultiSelectTreeViewItem)
                If l_Item Is Nothing Then Continue For
                Yield l_Item
                For Each l_Child In AllItems(l_Item)
                    Yield l_Child
                Next
            Next
        End Function

    End Class

    Public Class MultiSelectTreeViewItem
        Inherits TreeViewItem

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New MultiSelectTreeViewItem
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is MultiSelectTreeViewItem
        End Function

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            ' The innermost item under the mouse takes the click; the base marks it handled.
            If Not e.Handled AndAlso IsEnabled Then
                Dim l_Tree = ParentMultiSelectTreeView()
                If l_Tree IsNot Nothing Then l_Tree.SelectFromClick(Me, Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
            End If
            MyBase.OnMouseLeftButtonDown(e)
        End Sub

        Private Function ParentMultiSelectTreeView() As MultiSelectTreeView
            Dim l_Parent = ItemsControl.ItemsControlFromItemContainer(Me)
            Do While l_Parent IsNot Nothing
                If TypeOf l_Parent Is MultiSelectTreeView Then Return DirectCast(l_Parent, MultiSelectTreeView)
                l_Parent = ItemsControl.ItemsControlFromItemContainer(l_Parent)
            Loop
            Return Nothing
        End Function

    End Class

End Namespace
