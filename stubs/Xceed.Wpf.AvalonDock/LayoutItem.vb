' Stand-in for AvalonDock: the tab that holds one document or pane of the DockingManager. Its
' DataContext is the item of DocumentsSource or AnchorablesSource that it shows, so a container
' style binds the item's members directly (Title, ContentId, IsVisible, IsSelected, IsActive,
' CloseCommand).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Xceed.Wpf.AvalonDock.Controls

    Public Class LayoutItem
        Inherits TabItem

        Public Sub New()
            Dim l_Title As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
            l_Title.SetBinding(TextBlock.TextProperty, New Binding(NameOf(Title)) With {.Source = Me})
            ' Closes a document, hides a pane.
            Dim l_Close As New Button With {
                .Content = ChrW(&HD7),
                .Padding = New Thickness(3, 0, 3, 0),
                .Margin = New Thickness(6, 0, 0, 0),
                .BorderThickness = New Thickness(0),
                .Background = Brushes.Transparent,
                .Focusable = False,
                .VerticalAlignment = VerticalAlignment.Center
            }
            AddHandler l_Close.Click, AddressOf CloseButton_Click
            Dim l_Header As New StackPanel With {.Orientation = Orientation.Horizontal}
            l_Header.Children.Add(l_Title)
            l_Header.Children.Add(l_Close)
            Header = l_Header
        End Sub

        Private ReadOnly Property Pane As LayoutPaneControl
            Get
                Return TryCast(ItemsControl.ItemsControlFromItemContainer(Me), LayoutPaneControl)
            End Get
        End Property

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            e.Handled = True
            Dim l_Pane = Pane
            If l_Pane Is Nothing Then Exit Sub
            If l_Pane.IsDocumentPane Then
                l_Pane.Manager.CloseDocument(Me, l_Pane.ItemContainerGenerator.ItemFromContainer(Me))
            Else
                SetCurrentValue(IsVisibleProperty, False)
            End If
        End Sub

        Public Shared ReadOnly TitleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Title), GetType(String), GetType(LayoutItem))

        Public Property Title As String
            Get
                Return GetValue(TitleProperty)
            End Get
            Set(value As String)
                SetValue(TitleProperty, value)
            End Set
        End Property

        ''' <summary>The name the layout file records the item by.</summary>
        Public Shared ReadOnly ContentIdProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ContentId), GetType(String), GetType(LayoutItem))

        Public Property ContentId As String
            Get
                Return GetValue(ContentIdProperty)
            End Get
            Set(value As String)
                SetValue(ContentIdProperty, value)
            End Set
        End Property

        ''' <summary>Whether the tab is shown. A hidden tab gives its selection to a shown one.</summary>
        Public Shared Shadows ReadOnly IsVisibleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsVisible), GetType(Boolean), GetType(LayoutItem),
                                        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsVisibleChanged))

        Public Shadows Property IsVisible As Boolean
            Get
                Return GetValue(IsVisibleProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsVisibleProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim l_Item = DirectCast(d, LayoutItem)
            l_Item.Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
            Dim l_Pane = l_Item.Pane
            If l_Pane IsNot Nothing Then l_Pane.SelectVisibleItem()
        End Sub

        ''' <summary>Whether the item is the DockingManager's ActiveContent. Setting it activates the item.</summary>
        Public Shared ReadOnly IsActiveProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsActive), GetType(Boolean), GetType(LayoutItem),
                                        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsActiveChanged))

        Public Property IsActive As Boolean
            Get
                Return GetValue(IsActiveProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            If Not CBool(e.NewValue) Then Exit Sub
            Dim l_Item = DirectCast(d, LayoutItem)
            Dim l_Pane = l_Item.Pane
            If l_Pane Is Nothing Then Exit Sub
            If Not l_Item.IsVisible Then l_Item.SetCurrentValue(IsVisibleProperty, True)
            l_Pane.Manager.Activate(l_Pane.ItemContainerGenerator.ItemFromContainer(l_Item))
        End Sub

        ''' <summary>Run by a document's close button instead of the DockingManager's own close.</summary>
        Public Shared ReadOnly CloseCommandProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(CloseCommand), GetType(ICommand), GetType(LayoutItem))

        Public Property CloseCommand As ICommand
            Get
                Return GetValue(CloseCommandProperty)
            End Get
            Set(value As ICommand)
                SetValue(CloseCommandProperty, value)
            End Set
        End Property

    End Class

    ''' <summary>The tab control of the documents or of the panes; its tabs are LayoutItems.</summary>
    Friend Class LayoutPaneControl
        Inherits TabControl

        Friend ReadOnly Manager As DockingManager
        Friend ReadOnly IsDocumentPane As Boolean

        Friend Sub New(manager As DockingManager, isDocumentPane As Boolean)
            Me.Manager = manager
            Me.IsDocumentPane = isDocumentPane
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New LayoutItem
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is LayoutItem
        End Function

        ' One view per item, made by the manager's LayoutItemTemplateSelector when its tab is made
        ' and kept until the item leaves, so a tab switch builds nothing new.
        Private ReadOnly _Views As New Dictionary(Of Object, ContentPresenter)

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            Dim l_View As ContentPresenter = Nothing
            If Not _Views.TryGetValue(item, l_View) Then
                l_View = New ContentPresenter With {.Content = item}
                l_View.SetBinding(ContentPresenter.ContentTemplateSelectorProperty, New Binding(NameOf(DockingManager.LayoutItemTemplateSelector)) With {.Source = Manager})
                _Views(item) = l_View
            End If
            ' Set before the base call, which then leaves the tab's content as it is.
            DirectCast(element, LayoutItem).Content = l_View
            MyBase.PrepareContainerForItemOverride(element, item)
        End Sub

        Protected Overrides Sub ClearContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.ClearContainerForItemOverride(element, item)
            _Views.Remove(item)
        End Sub

        Friend Iterator Function LayoutItems() As IEnumerable(Of LayoutItem)
            For Each l_Content In Items
                Dim l_Item = TryCast(ItemContainerGenerator.ContainerFromItem(l_Content), LayoutItem)
                If l_Item IsNot Nothing Then Yield l_Item
            Next
        End Function

        ''' <summary>Moves the selection off a hidden tab, to the first shown one.</summary>
        Friend Sub SelectVisibleItem()
            Dim l_Selected = TryCast(ItemContainerGenerator.ContainerFromItem(SelectedItem), LayoutItem)
            If l_Selected IsNot Nothing AndAlso l_Selected.IsVisible Then Exit Sub
            Dim l_First = LayoutItems.FirstOrDefault(Function(i) i.IsVisible)
            If l_First IsNot Nothing Then
                SelectedItem = ItemContainerGenerator.ItemFromContainer(l_First)
            ElseIf l_Selected IsNot Nothing Then
                SelectedIndex = -1
            End If
        End Sub

        ''' <summary>A new selected tab, or a click inside the tab control, activates its item.</summary>
        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If IsKeyboardFocusWithin OrElse IsMouseOver Then Manager.Activate(SelectedItem)
        End Sub

        Protected Overrides Sub OnPreviewMouseDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseDown(e)
            Manager.Activate(SelectedItem)
        End Sub

    End Class

End Namespace
