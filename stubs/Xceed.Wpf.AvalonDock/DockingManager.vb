' Stand-in for AvalonDock: a plain docking area. Documents are tabs on the left, the tool panes
' tabs on the right, with a splitter between them. Each item's view comes from
' LayoutItemTemplateSelector, is made once and kept while the item is open, and each tab (a
' LayoutItem) gets its style from
' LayoutItemContainerStyleSelector. Panes do not float or move between sides.
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Xceed.Wpf.AvalonDock.Controls

Namespace Xceed.Wpf.AvalonDock

    ''' <summary>Raised before a document tab closes by itself; Cancel keeps it open.</summary>
    Public Class DocumentClosingEventArgs
        Inherits CancelEventArgs
    End Class

    Public Class DockingManager
        Inherits Decorator

        Private ReadOnly _Documents As New LayoutPaneControl(Me, True)
        Private ReadOnly _Anchorables As New LayoutPaneControl(Me, False)
        ' Pane states read from a layout file, applied once the pane's tab exists.
        Private ReadOnly _PendingStates As New Dictionary(Of Object, Tuple(Of Boolean, Boolean))

        Public Event DocumentClosing As EventHandler(Of DocumentClosingEventArgs)

        Public Sub New()
            Dim l_Grid As New Grid
            l_Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star), .MinWidth = 100})
            l_Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            l_Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(320), .MinWidth = 40})

            Dim l_Splitter As New GridSplitter With {.Width = 5, .HorizontalAlignment = HorizontalAlignment.Stretch, .ResizeBehavior = GridResizeBehavior.PreviousAndNext}
            Grid.SetColumn(l_Splitter, 1)
            Grid.SetColumn(_Anchorables, 2)
            _Anchorables.TabStripPlacement = Dock.Bottom
            l_Grid.Children.Add(_Documents)
            l_Grid.Children.Add(l_Splitter)
            l_Grid.Children.Add(_Anchorables)
            Child = l_Grid

            For Each l_Pane In {_Documents, _Anchorables}
                l_Pane.SetBinding(ItemsControl.ItemContainerStyleSelectorProperty, New Binding(NameOf(LayoutItemContainerStyleSelector)) With {.Source = Me})
                AddHandler l_Pane.ItemContainerGenerator.StatusChanged, AddressOf Generator_StatusChanged
            Next
            _Documents.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(NameOf(DocumentsSource)) With {.Source = Me})
            _Anchorables.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(NameOf(AnchorablesSource)) With {.Source = Me})
        End Sub

#Region " Properties "

        Public Shared ReadOnly DocumentsSourceProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(DocumentsSource), GetType(IEnumerable), GetType(DockingManager))

        Public Property DocumentsSource As IEnumerable
            Get
                Return GetValue(DocumentsSourceProperty)
            End Get
            Set(value As IEnumerable)
                SetValue(DocumentsSourceProperty, value)
            End Set
        End Property

        Public Shared ReadOnly AnchorablesSourceProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(AnchorablesSource), GetType(IEnumerable), GetType(DockingManager))

        Public Property AnchorablesSource As IEnumerable
            Get
                Return GetValue(AnchorablesSourceProperty)
            End Get
            Set(value As IEnumerable)
                SetValue(AnchorablesSourceProperty, value)
            End Set
        End Property

        ''' <summary>The document or pane content that was last activated.</summary>
        Public Shared ReadOnly ActiveContentProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ActiveContent), GetType(Object), GetType(DockingManager),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnActiveContentChanged))

        Public Property ActiveContent As Object
            Get
                Return GetValue(ActiveContentProperty)
            End Get
            Set(value As Object)
                SetValue(ActiveContentProperty, value)
            End Set
        End Property

        Private Shared Sub OnActiveContentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DockingManager).ShowActiveContent()
        End Sub

        Public Shared ReadOnly LayoutItemTemplateSelectorProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(LayoutItemTemplateSelector), GetType(DataTemplateSelector), GetType(DockingManager))

        Public Property LayoutItemTemplateSelector As DataTemplateSelector
            Get
                Return GetValue(LayoutItemTemplateSelectorProperty)
            End Get
            Set(value As DataTemplateSelector)
                SetValue(LayoutItemTemplateSelectorProperty, value)
            End Set
        End Property

        Public Shared ReadOnly LayoutItemContainerStyleSelectorProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(LayoutItemContainerStyleSelector), GetType(StyleSelector), GetType(DockingManager))

        Public Property LayoutItemContainerStyleSelector As StyleSelector
            Get
                Return GetValue(LayoutItemContainerStyleSelectorProperty)
            End Get
            Set(value As StyleSelector)
                SetValue(LayoutItemContainerStyleSelectorProperty, value)
            End Set
        End Property

#End Region

#Region " Activation "

        ''' <summary>Selects the active content's tab and marks only its tab active.</summary>
        Private Sub ShowActiveContent()
            Dim l_Content = ActiveContent
            For Each l_Pane In {_Documents, _Anchorables}
                If l_Content IsNot Nothing AndAlso l_Pane.Items.Contains(l_Content) Then l_Pane.SelectedItem = l_Content
                For Each l_Item In l_Pane.LayoutItems
                    Dim l_IsActive = l_Content IsNot Nothing AndAlso l_Pane.ItemContainerGenerator.ItemFromContainer(l_Item) Is l_Content
                    If l_Item.IsActive <> l_IsActive Then l_Item.SetCurrentValue(LayoutItem.IsActiveProperty, l_IsActive)
                Next
            Next
        End Sub

        ''' <summary>Makes a document or pane content the active one, as a click on it does.</summary>
        Friend Sub Activate(content As Object)
            If content Is Nothing OrElse content Is DependencyProperty.UnsetValue Then Exit Sub
            If ActiveContent Is content Then
                ShowActiveContent()
            Else
                SetCurrentValue(ActiveContentProperty, content)
            End If
        End Sub

#End Region

#Region " Documents "

        ''' <summary>
        ''' The close button of a document tab: the tab's CloseCommand when it has one; otherwise
        ''' DocumentClosing is raised and, unless cancelled, the document leaves DocumentsSource.
        ''' </summary>
        Friend Sub CloseDocument(item As LayoutItem, content As Object)
            If item.CloseCommand IsNot Nothing Then
                If item.CloseCommand.CanExecute(Nothing) Then item.CloseCommand.Execute(Nothing)
                Exit Sub
            End If
            Dim l_Args As New DocumentClosingEventArgs
            RaiseEvent DocumentClosing(Me, l_Args)
            If l_Args.Cancel Then Exit Sub
            Dim l_List = TryCast(DocumentsSource, IList)
            If l_List IsNot Nothing AndAlso Not l_List.IsReadOnly AndAlso Not l_List.IsFixedSize Then l_List.Remove(content)
        End Sub

#End Region

#Region " Layout "

        ''' <summary>The document tabs, each with the content it holds.</summary>
        Friend Iterator Function DocumentItems() As IEnumerable(Of Tuple(Of Object, LayoutItem))
            For Each l_Content In _Documents.Items
                Yield Tuple.Create(l_Content, TryCast(_Documents.ItemContainerGenerator.ContainerFromItem(l_Content), LayoutItem))
            Next
        End Function

        ''' <summary>The pane tabs, each with the content it holds.</summary>
        Friend Iterator Function AnchorableItems() As IEnumerable(Of Tuple(Of Object, LayoutItem))
            For Each l_Content In _Anchorables.Items
                Yield Tuple.Create(l_Content, TryCast(_Anchorables.ItemContainerGenerator.ContainerFromItem(l_Content), LayoutItem))
            Next
        End Function

        ''' <summary>
        ''' Shows or hides the pane that holds the content, and selects it when asked. A pane whose
        ''' tab does not exist yet gets the state when the tab is made.
        ''' </summary>
        Friend Sub SetPaneState(content As Object, visible As Boolean, selected As Boolean)
            _PendingStates(content) = Tuple.Create(visible, selected)
            ApplyPendingStates()
        End Sub

        Private Sub ApplyPendingStates()
            For Each l_Content In _PendingStates.Keys.ToArray()
                Dim l_Item = TryCast(_Anchorables.ItemContainerGenerator.ContainerFromItem(l_Content), LayoutItem)
                If l_Item Is Nothing Then Continue For
                Dim l_State = _PendingStates(l_Content)
                _PendingStates.Remove(l_Content)
                If l_Item.IsVisible <> l_State.Item1 Then l_Item.SetCurrentValue(LayoutItem.IsVisibleProperty, l_State.Item1)
                If l_State.Item1 AndAlso l_State.Item2 Then _Anchorables.SelectedItem = l_Content
            Next
            _Anchorables.SelectVisibleItem()
        End Sub

        Private Sub Generator_StatusChanged(sender As Object, e As EventArgs)
            If DirectCast(sender, ItemContainerGenerator).Status <> Primitives.GeneratorStatus.ContainersGenerated Then Exit Sub
            ' The tabs' style bindings are in place once the dispatcher reaches Loaded.
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(
                Sub()
                    ApplyPendingStates()
                    ShowActiveContent()
                End Sub))
        End Sub

#End Region

    End Class

End Namespace
