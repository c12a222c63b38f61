' Hosts the main window. It connects messenger traffic to the docking layout, dialogs, saved
' settings, the registration display and PNG export, and restores the last layout at start-up. The
' constructor first registers the message handlers. It then binds each saved ContentId to a live
' tool view model and loads the default layout file. SaveLayout writes that file in a form the
' constructor reads back: visible tools are stored as empty marker elements placed right after the
' Hidden element. Closing gives each dirty drawing a chance to cancel, then saves the Default
' layout.
Imports BridaTor.Common
Imports BridaTor.VM
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports GalaSoft.MvvmLight.Messaging
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Xceed.Wpf.AvalonDock.Layout.Serialization
Imports BridaTor.Controls
Imports BridaTor.VM.dsTemplates


Public Class MainWindow

    ''' <summary>
    ''' Created in the constructor over DockManager. The same instance restores layouts, saves them
    ''' and raises the callback that hands tool content back during loading.
    ''' </summary>
    Private layoutSerializer As XmlLayoutSerializer


#Region "Commands"

    ''' <summary>
    ''' Opens the About window as a modal dialog owned by this window. The second lambda means the
    ''' command can always execute.
    ''' </summary>
    Public Property ShowAboutWindowCommand As RelayCommand = New RelayCommand(
                       Sub()
                           Dim dlg As New AboutWindow
                           dlg.Owner = Me
                           dlg.ShowDialog()
                       End Sub,
                       Function() True)

#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        layoutSerializer = New XmlLayoutSerializer(DockManager)
        ' For NewLayout the message content is a layout file path, which is loaded at once. For
        ' SaveLayout it is a layout name, saved without overwrite, so an existing name only shows
        ' a message.
        Messenger.Default.Register(Of ApplicationMessage(Of String))(Me, Sub(m)
                                                                              If m.Message = ApplicationMessageType.NewLayout Then
                                                                                  layoutSerializer.Deserialize(m.Content)
                                                                              ElseIf m.Message = ApplicationMessageType.SaveLayout Then
                                                                                  SaveLayout(m.Content, False)
                                                                              End If
                                                                          End Sub)

        ' The new-drawing dialog is modal. The message's action receives the chosen template row
        ' only when ShowDialog returns True; Cancel or closing the dialog does nothing.
        Messenger.Default.Register(Of ApplicationMessageAction(Of TemplateRow))(Me, Sub(m)
                                                                                        If m.Message = ApplicationMessageType.NewTemplate Then

                                                                                            Dim dlg = New NewDrawingWindow
                                                                                            dlg.Owner = Me
                                                                                            If dlg.ShowDialog Then
                                                                                                m.Execute(DirectCast(dlg.DataContext, NewDrawingWindowVM).SelectedTemplate.Row)
                                                                                            End If
                                                                                        End If
                                                                                    End Sub)


        Messenger.Default.Register(Of ApplicationMessageType)(Me, Sub(m)
                                                                      If m = ApplicationMessageType.RedrawRuler Then
                                                                          ' Sent when the unit changes; keeps the current unit as
                                                                          ' the default for the next start.
                                                                          My.Settings.DefaultUnit = ViewModelLocator.Main.Unit
                                                                          ' Saved immediately, so the unit persists even if
                                                                          ' the program ends abnormally.
                                                                          My.Settings.Save()
                                                                      End If
                                                                  End Sub)


        ' The window shows whether this copy is unregistered, and checks again when a licence is
        ' registered; the status bar reports the new state.
        txtUnregistered.Visibility = If(ViewModelLocator.Main.IsUnregistered, Visibility.Visible, Visibility.Collapsed)
        Messenger.Default.Register(Of ApplicationMessage)(Me, Sub(m)
                                                                  If m.Content = ApplicationMessageType.RegistrationChanged Then
                                                                      Dim unregistered = ViewModelLocator.Main.IsUnregistered
                                                                      txtUnregistered.Visibility = If(unregistered, Visibility.Visible, Visibility.Collapsed)
                                                                      ' The status text follows the same registration
                                                                      ' check that sets the banner's visibility.
                                                                      Messenger.Default.Send(New ApplicationMessage(Of Tuple(Of String, Integer, StatusIcon))(ApplicationMessageType.UpdateStatus,
                                                                                                                                                            Tuple.Create(If(unregistered, "Unregistered", "Registered"), 0, StatusIcon.Message)))
                                                                  End If
                                                              End Sub)

        Messenger.Default.Register(Of ApplicationMessage(Of DrawingVM))(Me, Sub(m)

                                                                                If m.Message = ApplicationMessageType.SaveAsImage Then
                                                                                    ' Every canvas frame in the window is searched, and
                                                                                    ' the one whose DataContext is the very drawing
                                                                                    ' object in the message is picked, by reference.
                                                                                    Dim frames = VisualTreeExtensions.GetVisualDescendents(Of DesignerCanvasFrame)(Me).ToArray
                                                                                    If frames.Length > 0 Then
                                                                                        Dim frame = frames.FirstOrDefault(Function(dcf) dcf.DataContext Is m.Content)
                                                                                        If frame IsNot Nothing Then
                                                                                            ' Takes the second ItemsControlWithoutCP inside the
                                                                                            ' frame. First throws if the frame holds fewer than
                                                                                            ' two.
                                                                                            Dim ic = (From x In VisualTreeExtensions.GetVisualDescendents(Of BD_Desktop.Controls.ItemsControlWithoutCP)(frame) Skip 1).First
                                                                                            ' The rendered element is the Grid two levels above
                                                                                            ' that items control, so the PNG shows everything
                                                                                            ' inside that grid.
                                                                                            Dim g As Grid = VisualTreeHelper.GetParent(VisualTreeHelper.GetParent(ic))

                                                                                            Dim canvas = VisualTreeExtensions.GetVisualDescendent(Of DesignerCanvas)(ic)
                                                                                            If ic IsNot Nothing Then
                                                                                                ' An empty name means the save dialog was cancelled,
                                                                                                ' and nothing is written.
                                                                                                Dim fileName = ViewModelLocator.DlgService.ShowSave(FileFilterType.Image, "", "Save Image", "")
                                                                                                If Not String.IsNullOrEmpty(fileName) Then
                                                                                                    BridaTor.Controls.Extensions.SaveAsPNG(BridaTor.Controls.Extensions.ToRenderTargetBitmap(g), fileName)
                                                                                                End If

                                                                                            End If
                                                                                        End If
                                                                                    End If

                                                                                End If

                                                                            End Sub)

        ' Maps each saved ContentId back to the live tool view model, by the ToolContentId each
        ' view model sets. An unknown ID gets no content.
        AddHandler layoutSerializer.LayoutSerializationCallback,
            Sub(s, e)

                ' The view model is read each time the callback runs, so it must already be the
                ' window's DataContext when any layout is deserialised.
                Dim vm = DirectCast(Me.DataContext, MainWindowVM)
                Select Case e.Model.ContentId
                    Case ColorBoxVM.ToolContentId
                        e.Content = vm.ColorBox
                    Case ToolBoxVM.ToolContentId
                        e.Content = vm.ToolBox
                    Case PropertiesVM.ToolContentId
                        e.Content = vm.Properties
                    Case ExplorerVM.ToolContentId
                        e.Content = vm.Explorer
                    Case ActionHistoryVM.ToolContentId
                        e.Content = vm.ActionHistory
                    Case DataSourceSelectorVM.ToolContentId
                        e.Content = vm.DataSource

                    Case DataPreviewVM.ToolContentId
                        e.Content = vm.DataPreview

                    Case AlbumVM.ToolContentId
                        e.Content = vm.Album

                    Case CamCaptureVM.ToolContentId
                        e.Content = vm.CamCapture

                    Case DuplicateTransformVM.ToolContentId
                        e.Content = vm.DuplicateTransform

                    Case AssetsLibraryVM.ToolContentId
                        e.Content = vm.AssetsLibrary

                    Case PageSetupVM.ToolContentId
                        e.Content = vm.PageSetup

                    Case PhotosVM.ToolContentId
                        e.Content = vm.PhotosManager

                    Case LivePrintVM.ToolContentId
                        e.Content = vm.LivePrint

                End Select

            End Sub

        ' Stays True unless the default layout file is read, cleaned and deserialised without
        ' error.
        Dim loadDesignLayout = True

        If IO.File.Exists(General.DEFAULT_LAYOUT_PATH) Then
            Try
                Dim x = XElement.Load(General.DEFAULT_LAYOUT_PATH)
                ' SaveLayout inserts one empty element per visible tool directly after Hidden.
                ' Every node from there to the end of the root is treated as such a marker.
                Dim marker = x.Element("Hidden").NextNode
                Dim vm = DirectCast(Me.DataContext, MainWindowVM)
                While marker IsNot Nothing

                    ' Matches a tool by comparing its ContentId with the marker element's name. A
                    ' name with no matching tool is simply removed.
                    Dim tool = vm.Tools.FirstOrDefault(Function(t) t.ContentId = DirectCast(marker, XElement).Name)
                    If tool IsNot Nothing Then
                        If Not tool.IsVisible Then
                            ' Visibility is set before deserialising, so tools saved as visible
                            ' are shown again.
                            tool.IsVisible = True
                        End If
                    End If
                    ' The next node is fetched before Remove, because a detached node no longer
                    ' has a following sibling and the loop would stop early.
                    Dim current = marker
                    marker = marker.NextNode
                    current.Remove()


                End While
                ' The file is saved without markers before deserialising, so the serializer reads
                ' only layout elements.
                x.Save(General.DEFAULT_LAYOUT_PATH)
                layoutSerializer.Deserialize(General.DEFAULT_LAYOUT_PATH)
                loadDesignLayout = False
            Catch ex As Exception
                ' Any failure in reading, cleaning or deserialising is logged and leaves
                ' loadDesignLayout True.
                WriteToLogFile(ex, "")
            End Try
            If loadDesignLayout Then
                ' A default layout that failed to load is deleted, so the next start goes straight
                ' to the design layout.
                IO.File.Delete(General.DEFAULT_LAYOUT_PATH)
            End If

        End If

        ' Without a usable default layout, the design layout shipped beside the program is loaded
        ' instead.
        If loadDesignLayout Then
            Dim vm = DirectCast(Me.DataContext, MainWindowVM)
            Dim designLayout = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Design.Layout.xml")
            ' Checked through the command, so the view model decides whether the design layout
            ' file can be loaded.
            If vm.LoadLayoutCommand.CanExecute(designLayout) Then
                vm.LoadLayoutCommand.Execute(designLayout)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Invalid file-name characters become spaces and ".Layout.xml" is appended if missing. For
    ''' example, "My/Work" becomes "My Work.Layout.xml" in the app data folder. With overwrite
    ''' False, an existing file only produces a message.
    ''' </summary>
    Private Sub SaveLayout(ByVal layoutName As String, overwrite As Boolean)
        Dim invalidChars = Path.GetInvalidFileNameChars
        For Each c In invalidChars
            layoutName = layoutName.Replace(c, " "c)
        Next
        If Not layoutName.EndsWith(".Layout.xml") Then
            layoutName = layoutName & ".Layout.xml"
        End If
        Dim fn = Path.Combine(General.APP_DATA_FOLDER_PATH, layoutName)
        If Not IO.Directory.Exists(General.APP_DATA_FOLDER_PATH) Then
            IO.Directory.CreateDirectory(General.APP_DATA_FOLDER_PATH)
        End If
        ' The message is shown and the method returns before anything is serialised, so the
        ' existing file is untouched.
        If Not overwrite AndAlso File.Exists(fn) Then
            ViewModelLocator.DlgService.ShowMessage("A layout with the same name already exists.", True)
            Exit Sub
        End If

        layoutSerializer.Serialize(fn)
        Using r As New IO.StreamReader(fn)
            Dim x = XElement.Load(r)
            ' Only the first document pane is emptied. Open drawings are therefore not stored in
            ' the layout, while the pane itself is kept.
            Dim d = x.Descendants("LayoutDocumentPane").FirstOrDefault
            If d IsNot Nothing Then
                d.RemoveNodes()
            End If
            ' The reader is closed before the StreamWriter below opens the same file for writing.
            r.Close()

            Dim vm = DirectCast(Me.DataContext, MainWindowVM)
            For Each tool In vm.Tools
                If tool.IsVisible Then
                    ' Each AddAfterSelf inserts right after Hidden, so markers end up in reverse
                    ' tool order. The constructor reads them without regard to order.
                    x.Element("Hidden").AddAfterSelf(New XElement(tool.ContentId, ""))
                End If
            Next

            ' StreamWriter replaces the file written by Serialize with the edited XML.
            Using w As New StreamWriter(fn)
                x.Save(w)
            End Using

        End Using


    End Sub
    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' The Properties pane shows the drawing's one Selection object, which stays the same while
    ''' the selected objects change; when its Type changes, the per-type template is chosen again.
    ''' </summary>
    Private Sub PropertiesContent_TargetUpdated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)
        ' Only Tag updates matter here; other bound properties leave the template alone.
        If e.Property IsNot FrameworkElement.TagProperty Then Exit Sub
        Dim cc = CType(sender, ContentControl)
        Dim selector = cc.ContentTemplateSelector
        ' Clearing and then restoring the same selector makes the ContentControl choose its
        ' template again. Assigning the same instance without clearing it first would not.
        cc.ContentTemplateSelector = Nothing
        cc.ContentTemplateSelector = selector
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Drawings are gathered into an array first, so closing them cannot disturb the
        ' enumeration.
        Dim dirty_docs = (From d In ViewModelLocator.Main.Drawings
                          Where d.IsDirty).ToArray
        If dirty_docs.Length > 0 Then


            For Each d In dirty_docs
                ' The first drawing whose CloseInternal returns False cancels the window close,
                ' and the remaining dirty drawings are not asked.
                If Not d.CloseInternal Then
                    e.Cancel = True
                    Exit For
                End If
            Next
        End If
        ' A close that goes ahead is announced, so the trial's pending auto-close is cancelled.
        If Not e.Cancel Then
            Messenger.Default.Send(New ApplicationMessage(ApplicationMessageType.ClosingProgram, Me))
        End If
        ' Runs whether or not the close was cancelled. It overwrites the Default layout that the
        ' constructor loads at the next start.
        SaveLayout("Default.Layout.xml", True)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub DockManager_DocumentClosing(sender As Object, e As Xceed.Wpf.AvalonDock.DocumentClosingEventArgs)
        ' The docking manager never closes a document pane item itself; documents close only
        ' through other code paths.
        e.Cancel = True
    End Sub


    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Tab Then
            Dim c = CType(FocusManager.GetFocusedElement(Me), FrameworkElement)
            ' Applies only when the focused element is a TextBox that accepts tabs and Ctrl is
            ' held. Plain Tab still inserts a tab there.
            If TypeOf (c) Is TextBox AndAlso CType(c, TextBox).AcceptsTab AndAlso Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
                    c.MoveFocus(New TraversalRequest(FocusNavigationDirection.Previous))
                Else
                    c.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                End If
                ' Marks the key handled so the TextBox does not also insert a tab.
                e.Handled = True
            End If
        End If
    End Sub

End Class
