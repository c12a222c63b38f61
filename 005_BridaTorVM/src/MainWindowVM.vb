' Acts as the main window's view model: it holds the open drawings, tracks the active drawing and
' the active pane, and exposes the commands for new, open, clone, save-all, layouts and
' registration. New, open and clone create or load a DrawingVM and attach handlers that record
' undo states and refresh SaveAllCommand. Each drawing goes into a private collection that
' Drawings exposes read-only, and then becomes ActiveDrawing, which broadcasts
' ActiveDrawingChanged over the MvvmLight messenger. Closed-drawing and status-update notices
' arrive as messenger messages registered in the constructor. Initialize creates the first
' drawing, so it must run before anything reads ActiveDrawing.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports GalaSoft.MvvmLight.Messaging
Imports System.Windows.Documents
Imports BridaTor.Common

Public Class MainWindowVM
    Inherits ViewModelBase

#Region " Command Definitions "

    <Xml.Serialization.XmlIgnore> Public Property NewCommand As New RelayCommand(Of Boolean)(Sub(p) New_Executed(p), Function(p) True)
    ''' <summary>
    ''' An empty path is allowed so that Open_Executed can ask for a file with the open dialog; a
    ''' given path must already exist.
    ''' </summary>
    <Xml.Serialization.XmlIgnore> Public Property OpenCommand As New RelayCommand(Of String)(Sub(filePath) Open_Executed(filePath),
                                                                                            Function(filePath) (String.IsNullOrEmpty(filePath) OrElse System.IO.File.Exists(filePath)))
    ''' <summary>
    ''' CanExecute is true only while some drawing is dirty, so every change to a drawing's IsDirty
    ''' has to call RaiseCanExecuteChanged, or the command stays stuck in its old state.
    ''' </summary>
    <Xml.Serialization.XmlIgnore> Public Property SaveAllCommand As New RelayCommand(Sub() SaveAll_Executed(), Function() Drawings.Any(Function(f) f.IsDirty))
    <Xml.Serialization.XmlIgnore> Public Property CloneCommand As New RelayCommand(Sub() Clone_Executed(), Function() Me.ActiveDrawing IsNot Nothing)
    <Xml.Serialization.XmlIgnore> Public Property SetActiveWindowCommand As New RelayCommand(Of PaneVM)(Sub(p) SetActiveWindow_Executed(p), Function(p) True)
    <Xml.Serialization.XmlIgnore> Public Property LoadLayoutCommand As New RelayCommand(Of String)(Sub(p) LoadLayout_Executed(p),
                                                                                                  Function(p) (String.IsNullOrEmpty(p) OrElse System.IO.File.Exists(p)))
    <Xml.Serialization.XmlIgnore> Public Property SaveLayoutCommand As New RelayCommand(Sub() SaveLayout_Executed(), Function() True)
    <Xml.Serialization.XmlIgnore> Public Property RegisterCommand As New RelayCommand(Sub() Register_Executed(), Function() True)
    <Xml.Serialization.XmlIgnore> <System.Runtime.Serialization.IgnoreDataMember> Public Property ChangeUnitCommand As New RelayCommand(Of Unit)(Sub(p) Me.Unit = p, Function(p) True)

    Private _Unit As Unit = Unit.Inch

#End Region

#Region " Constructors "

    Public Sub New()

        ' The MRU setting can load as Nothing, and AddToMRU and the MRU property both need a
        ' collection to work on.
        If My.Settings.MRU Is Nothing Then My.Settings.MRU = New Specialized.StringCollection

        'messenger registration
        Messenger.Default.Register(Of ApplicationMessage)(Me, Sub(msgData)
                                                                  If TypeOf msgData.Sender Is DrawingVM AndAlso msgData.Content = ApplicationMessageType.DrawingClosed Then
                                                                      Dim d = DirectCast(msgData.Sender, DrawingVM)
                                                                      ' The closed drawing is removed and disposed here
                                                                      ' rather than by its sender. Save All is then
                                                                      ' re-evaluated, because the removed drawing may have
                                                                      ' been the only dirty one.
                                                                      _drawings.Remove(d)
                                                                      d.Dispose()
                                                                      SaveAllCommand.RaiseCanExecuteChanged()

                                                                      ' With no drawings left, FirstOrDefault gives
                                                                      ' Nothing, and the ActiveContent setter then also
                                                                      ' clears ActiveDrawing.
                                                                      Me.ActiveContent = _drawings.FirstOrDefault
                                                                      RaisePropertyChanged("ActiveDrawing")
                                                                  End If
                                                              End Sub)

        ' Status updates arrive as a tuple of message text, progress value and icon, in that
        ' order.
        Messenger.Default.Register(Of ApplicationMessage(Of Tuple(Of String, Integer, StatusIcon)))(Me,
                                                                                                        Sub(msgData)
                                                                                                            If msgData.Message = ApplicationMessageType.UpdateStatus Then
                                                                                                                Me.StatusMessage = msgData.Content.Item1
                                                                                                                Me.StatusProgress = msgData.Content.Item2
                                                                                                                Me.StatusIcon = msgData.Content.Item3
                                                                                                            End If
                                                                                                        End Sub)

    End Sub

    Public Sub Initialize(env As IEnvironmentService)

        ' In design mode only a blank drawing is created, so no command-line file is opened and no
        ' visibility is forced.
        If IsInDesignMode Then
            NewCommand.Execute(True)
            Return
        End If

        NewCommand.Execute(True)
        Dim parameters As String() = env.GetCommandLineArguments.ToArray
        ' Only the second argument is used as a drawing path; any further arguments are ignored.
        ' If the file is opened, Open_Executed may close the blank drawing created just above.
        If parameters.Length > 1 Then OpenCommand.Execute(parameters(1))

        'make sure that we set target window visiblity for the active drawing needs to be true (main ribbon tab is context sensitive)
        Me.ActiveDrawing.IsVisible = True
        ' This relies on ActiveDrawing having been set by the New or Open step above; it is
        ' Nothing only if no template was available.
        If Not Me.ActiveDrawing.IsActive Then Me.ActiveDrawing.IsActive = True

    End Sub

    Public Sub NotifyStatusUpdate(msg As String, progress As Integer, icon As StatusIcon)
        Me.StatusMessage = msg
        Me.StatusProgress = progress
        Me.StatusIcon = icon
    End Sub

    ''' <summary>
    ''' Resets the status bar to the same values the fields start with.
    ''' </summary>
    Public Sub NotifyStatusDefault()
        Me.StatusMessage = "Ready"
        Me.StatusProgress = 0
        Me.StatusIcon = StatusIcon.Message
    End Sub

#End Region

#Region " Command "

    ''' <summary>
    ''' Increases only when a new drawing is created and is never decreased, so closing Drawing2
    ''' does not let its name be reused.
    ''' </summary>
    Private _NextDrawingNumber As Integer = 1

    Private _drawings As New ObservableCollection(Of DrawingVM)
    ''' <summary>
    ''' The read-only wrapper views _drawings live, so outside code sees every Add and Remove but
    ''' cannot change the list itself.
    ''' </summary>
    Private _readonlyDrawings As New ReadOnlyObservableCollection(Of DrawingVM)(_drawings)

    Private Sub Register_Executed()

        Dim licenseFile = ViewModelLocator.DlgService.ShowOpen(FileFilterType.License, "", "Select BridaTor License File")
        If String.IsNullOrEmpty(licenseFile) Then Exit Sub

        ' The file is checked before it is copied into the application data folder, so
        ' IsUnregistered only ever finds a copied file that passed this check.
        Dim m = License.Check(licenseFile)

        Select Case m.Status
            Case License.LicenseStatus.Registered
                IO.File.Copy(licenseFile, Path.Combine(General.APP_DATA_FOLDER_PATH, "BridaTor.lic"))
                Messenger.Default.Send(New ApplicationMessage(Common.ApplicationMessageType.RegistrationChanged, Nothing))
                ViewModelLocator.DlgService.ShowMessage("Thank you for registering your copy of BridaTor.", False)
                ' IsUnregistered reads the license file each time it is read, so raising this
                ' change makes bindings pick up the newly copied file.
                RaisePropertyChanged("IsUnregistered")
            Case Else
                ViewModelLocator.DlgService.ShowMessage("Selected license file is either invalid or expired.", True)
        End Select

    End Sub

    Private Sub Clone_Executed()

        If Me.ActiveDrawing Is Nothing Then
            ViewModelLocator.DlgService.ShowMessage("Clone command requires an active badge file.", True)
            Exit Sub
        End If

        'create the new drawing and make a copy of the active drawing
        Dim cloneddrawing = DrawingSerializer.ImportFromXML(DrawingSerializer.ExportToXML(Me.ActiveDrawing, False), False)

        Dim counter = 1
        Dim newTitle = Me.ActiveDrawing.Title & " " & counter.ToString

        ' Picks the first free numbered suffix. For example, cloning "Badge" while "Badge 1" is
        ' open tries "Badge 1", finds it taken, and settles on "Badge 2".
        While Drawings.Any(Function(d) d.Title = newTitle)
            counter += 1
            newTitle = Me.ActiveDrawing.Title & " " & counter.ToString
        End While

        'set properties of new drawing
        cloneddrawing.Title = newTitle
        ' Marked new and dirty so that the copy counts as unsaved and enables Save All.
        cloneddrawing.IsNew = True
        cloneddrawing.IsDirty = True
        ' The clone starts with the source's undo history instead of an empty stack, so undo on
        ' the copy can step back through the original's edits.
        cloneddrawing.UndoStack = DirectCast(Me.ActiveDrawing.UndoStack.Clone, UndoRedoObservableCollection(Of DrawingVM.Memento))

        ' The copy's objects and settings record undo states and keep its commands current, as
        ' those of an opened drawing do.
        AttachChangeHandlers(cloneddrawing)

        'add new drawing to collection
        _drawings.Add(cloneddrawing)

        'assign new drawing as active drawing
        Me.ActiveDrawing = cloneddrawing
        SaveAllCommand.RaiseCanExecuteChanged()

    End Sub

    ''' <summary>
    ''' Only objects present when the drawing is opened or cloned get this handler. Each handler records
    ''' undo state, and a change to IsSelected also refreshes Selection and the
    ''' drawing's commands.
    ''' </summary>
    Private Sub AttachChangeHandlers(d As DrawingVM)
        For Each o In d.FrontChildren.Concat(d.BackChildren)
            AddHandler o.PropertyChanged,
                Sub(sender, e)
                    d.SaveStateOnObjectPropertyChange(o, e.PropertyName)
                    If e.PropertyName = "IsSelected" Then
                        d.RaisePropertyChanged("Selection")
                        d.UpdateCommands()
                    End If
                End Sub

        Next

        ' New_Executed attaches these same two drawing-level reactions itself, but without the
        ' per-object loop.
        AddHandler d.PropertyChanged,
            Sub(sender, e)
                d.SaveStateOnDrawingPropertyChange(e.PropertyName)
                If e.PropertyName = "IsDirty" Then SaveAllCommand.RaiseCanExecuteChanged()
            End Sub
    End Sub

    ''' <summary>
    ''' Puts the path first in the recent-files list; an opened and a saved drawing both land here.
    ''' </summary>
    Friend Sub AddToMRU(filePath As String)
        'avoid dups in MRU list
        Dim idx As Integer = -1
        ' Repeats until IndexOf finds no more matches, so every earlier copy of the path is
        ' removed, not only the first.
        Do
            idx = My.Settings.MRU.IndexOf(filePath)
            If idx >= 0 Then
                My.Settings.MRU.RemoveAt(idx)
            End If
        Loop While (idx >= 0)

        'maintain max size of mru (20)
        If My.Settings.MRU.Count >= 20 Then
            My.Settings.MRU.RemoveAt(My.Settings.MRU.Count - 1)
        End If

        My.Settings.MRU.Insert(0, filePath)
        My.Settings.Save()

        ' MRU returns a fresh copy of the setting on every read, so bindings only see the new
        ' order after this notification.
        RaisePropertyChanged("MRU")
    End Sub

    Private Sub SetActiveWindow_Executed(pane As PaneVM)
        If pane Is Nothing Then Exit Sub

        ' Acts as a toggle: a hidden pane is shown and activated, and a visible pane is hidden.
        If pane.IsVisible = False Then 'file window is currently closed

            pane.IsVisible = True

            If pane.IsActive = False Then pane.IsActive = True

        Else    'already open, close it

            pane.IsVisible = False

        End If
    End Sub

    Private Sub New_Executed(useDefaultTemplate As Boolean)

        Dim selectedTemplate As dsTemplates.TemplateRow = Nothing

        If useDefaultTemplate Then
            selectedTemplate = ViewModelLocator.NewDrawing.DefaultTemplate
        Else
            ' The choice counts only if the dialog's handler calls this callback with a row while
            ' Send runs. Otherwise selectedTemplate stays Nothing and no drawing is created.
            Dim dlgMsg As New ApplicationMessageAction(Of dsTemplates.TemplateRow)(ApplicationMessageType.NewTemplate, Sub(r) If r IsNot Nothing Then selectedTemplate = r)
            Messenger.Default.Send(dlgMsg)
        End If

        If selectedTemplate Is Nothing Then Exit Sub

        ' The drawing is placed in the default drawings folder, or in the temporary folder when
        ' that setting is empty, and named from the counter, for example Drawing1.badge.
        Dim d As New DrawingVM(Path.Combine(If(String.IsNullOrEmpty(My.Settings.DefaultDrawingsPath), Path.GetTempPath, My.Settings.DefaultDrawingsPath), "Drawing" & _NextDrawingNumber.ToString & ".badge"))

        d.InitPrintSettings(selectedTemplate)
        ' The base undo entry is taken again, so that it holds the template's size and page.
        d.UndoStack = New UndoRedoObservableCollection(Of DrawingVM.Memento)
        d.SaveInitialState()

        ' Unlike opened or cloned drawings, a new drawing has no per-object handlers attached
        ' here, only these two drawing-level ones.
        AddHandler d.PropertyChanged, Sub(sender, e)
                                          If e.PropertyName = "IsDirty" Then SaveAllCommand.RaiseCanExecuteChanged()
                                      End Sub

        AddHandler d.PropertyChanged,
            Sub(sender, e)
                d.SaveStateOnDrawingPropertyChange(e.PropertyName)
            End Sub

        _drawings.Add(d)

        _NextDrawingNumber += 1
        ' The drawing just added is the last one in the collection, so it becomes the active
        ' drawing.
        ActiveDrawing = _drawings.Last

    End Sub

    Private Sub Open_Executed(filePath As String)

        If String.IsNullOrEmpty(filePath) Then filePath = ViewModelLocator.DlgService.ShowOpen(FileFilterType.Drawing, "", "")
        If filePath = "" Then Exit Sub

        Try

            'check if requested drawing is already loaded
            Dim d = _drawings.FirstOrDefault(Function(fm) fm.FullPath = filePath)

            'drawing is not currently loaded, hydrate from disk
            If d Is Nothing Then

                d = DrawingVM.Open(filePath, True)

                'check if open operation raised an exception
                If d Is Nothing Then Exit Sub

                AttachChangeHandlers(d)

                ' An untouched drawing at index 0 (new, not dirty, and closable) is closed so that
                ' opening a file replaces the empty startup drawing instead of sitting beside it.
                If _drawings.Count > 0 AndAlso Not _drawings(0) Is d AndAlso _drawings(0).IsNew AndAlso Not _drawings(0).IsDirty AndAlso _drawings(0).CloseCommand.CanExecute(Nothing) Then
                    _drawings(0).CloseCommand.Execute(Nothing)
                End If
                _drawings.Add(d)
                Me.ActiveDrawing = d

                ' Only files actually loaded from disk are put into the recent-files list; an
                ' already-open path is not moved to the front.
                AddToMRU(d.FullPath)

            End If

            NotifyStatusUpdate("Done", 100, StatusIcon.Message)

        Catch ex As Exception

            'notify user of the error
            ViewModelLocator.DlgService.ShowMessage(ex.Message, True)

        Finally

            ' Runs after both success and error, so the status bar returns to Ready whatever
            ' happened.
            NotifyStatusDefault()

        End Try

    End Sub

    Private Sub SaveAll_Executed()
        ' The Where filter runs lazily as the loop advances, and each drawing's IsDirty is checked
        ' again just before its SaveCommand runs with False.
        For Each d In Drawings.Where(Function(f) f.IsDirty)
            If d.IsDirty Then d.SaveCommand.Execute(False)
        Next
    End Sub

    Private Sub LoadLayout_Executed(path As String)

        ' The active drawing is remembered so that it can be restored if applying the layout
        ' changes it.
        Dim dwg = ActiveDrawing

        Dim layoutFileName As String

        If path <> "" AndAlso File.Exists(path) Then
            layoutFileName = path
        Else
            layoutFileName = ViewModelLocator.DlgService.ShowOpen(FileFilterType.Layout, "", "")
        End If

        If layoutFileName <> "" AndAlso File.Exists(layoutFileName) Then

            Dim doc = XElement.Load(layoutFileName)

            ' Every sibling element that follows "Hidden" is treated as the name of a tool. A
            ' matching tool in Tools is made visible, and the element is removed, so the rewritten
            ' file no longer lists those tools.
            Dim node = doc.Element("Hidden").NextNode
            While Not node Is Nothing
                Dim tool = Tools.FirstOrDefault(Function(t) t.ContentId = DirectCast(node, XElement).Name)
                If Not tool Is Nothing Then
                    If tool.IsVisible = False Then
                        tool.IsVisible = True
                    End If
                End If
                Dim nodeToRemove = node
                ' The next node is taken before the current one is removed, because Remove
                ' detaches the node and ends the walk along its siblings.
                node = node.NextNode
                nodeToRemove.Remove()
            End While
            doc.Save(layoutFileName)

            Messenger.Default.Send(New ApplicationMessage(Of String)(Common.ApplicationMessageType.NewLayout, layoutFileName))

        End If

        ' If handling the new layout switched the active drawing, the remembered drawing is put
        ' back as both ActiveDrawing and ActiveContent and is marked active and selected again.
        If Not ActiveDrawing Is dwg Then
            If Not ActiveDrawing Is Nothing Then
                ActiveDrawing.IsActive = False
                ActiveDrawing.IsSelected = False
            End If

            ActiveDrawing = dwg
            ActiveContent = dwg

            ActiveDrawing.IsActive = True
            ActiveDrawing.IsSelected = True
        End If

    End Sub

    Private Sub SaveLayout_Executed()

        Dim layoutName = ViewModelLocator.DlgService.PromptInput("Provide a name for layout to save:", "Save Layout")
        If layoutName = "" Then Exit Sub

        ' Saving the layout is left to whoever handles the SaveLayout message. The Layouts
        ' notification afterwards makes the list read the layout folders again.
        Messenger.Default.Send(New ApplicationMessage(Of String)(Common.ApplicationMessageType.SaveLayout, layoutName))

        RaisePropertyChanged("Layouts")

    End Sub

    Public Property Unit As Unit
        Get
            Return _Unit
        End Get
        Set(value As Unit)
            If _Unit = value Then Exit Property

            _Unit = value
            RaisePropertyChanged("Unit")
            ' The ruler is redrawn only when the unit really changes, because equal values leave
            ' the setter early.
            Messenger.Default.Send(Of ApplicationMessageType)(ApplicationMessageType.RedrawRuler)
        End Set
    End Property

    Public Function ToUnits(value As Double) As Double
        ' The unit comes from ViewModelLocator.Main, not from this instance. With inches the
        ' factor is 96, so 192 becomes 2; any other unit uses the second factor.
        Dim dpu As Double = If(ViewModelLocator.Main.Unit = Unit.Inch, 96.0, 37.79527559055118)
        Return value / dpu
    End Function

    Public Function FromUnits(value As Double) As Double
        Dim dpu As Double = If(ViewModelLocator.Main.Unit = Unit.Inch, 96.0, 37.79527559055118)
        ' The inverse of ToUnits: with inches, 2 becomes 192.
        Return value * dpu
    End Function

#End Region

#Region " Commands "
    Public ReadOnly Property Drawings As ReadOnlyObservableCollection(Of DrawingVM)
        Get
            ' Recreates the collection and its wrapper if either field is Nothing, so callers
            ' never get Nothing back.
            If _drawings Is Nothing Then _drawings = New ObservableCollection(Of DrawingVM)
            If _readonlyDrawings Is Nothing Then _readonlyDrawings = New ReadOnlyObservableCollection(Of DrawingVM)(_drawings)
            Return _readonlyDrawings
        End Get
    End Property

    Public ReadOnly Property Tools As IEnumerable(Of ToolVM)
        Get
            ' Builds a new array of the fourteen tool panes on every read. LoadLayout_Executed
            ' searches this list by ContentId.
            Return New ToolVM() _
                {
                    ToolBox,
                    Explorer,
                    ColorBox,
                    Properties,
                    ActionHistory,
                    DataSource,
                    DataPreview,
                    Album,
                    PageSetup,
                    CamCapture,
                    PhotosManager,
                    DuplicateTransform,
                    AssetsLibrary,
                    LivePrint
                }

        End Get
    End Property

    Public ReadOnly Property IsUnregistered As Boolean
        Get
            Dim licenseFile = Path.Combine(General.APP_DATA_FOLDER_PATH, "BridaTor.lic")

            ' The copied license is checked again on each read. The result is true when the file
            ' is missing or its status is anything other than Registered.
            If File.Exists(licenseFile) Then Return License.Check(licenseFile).Status <> License.LicenseStatus.Registered

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Each tool pane gets this view model when it is constructed.
    ''' </summary>
    Public Property Explorer As New ExplorerVM(Me)
    Public Property ColorBox As New ColorBoxVM(Me)
    Public Property Properties As New PropertiesVM(Me)
    Public Property ToolBox As New ToolBoxVM(Me, Nothing)
    Public Property ActionHistory As New ActionHistoryVM(Me)
    Public Property DataSource As New DataSourceSelectorVM(Me)
    Public Property DataPreview As New DataPreviewVM(Me)
    Public Property Album As New AlbumVM(Me)
    Public Property PageSetup As New PageSetupVM(Me)
    Public Property CamCapture As New CamCaptureVM(Me)
    Public Property PhotosManager As New PhotosVM(Me)
    Public Property DuplicateTransform As New DuplicateTransformVM(Me)
    Public Property AssetsLibrary As New AssetsLibraryVM(Me)
    Public Property LivePrint As New LivePrintVM(Me)

    Private _activeDrawing As DrawingVM = Nothing
    Public Property ActiveDrawing As DrawingVM
        Get
            Return _activeDrawing
        End Get
        Set(value As DrawingVM)

            ' Assigning the drawing that is already active does nothing, so neither the message
            ' nor the notification is repeated.
            If _activeDrawing Is value Then Exit Property

            If (_activeDrawing IsNot Nothing) AndAlso (_activeDrawing.IsActive = True) Then _activeDrawing.IsActive = False

            'now update
            _activeDrawing = value
            If _activeDrawing IsNot Nothing Then
                ' The window title is only updated when a drawing becomes active; clearing
                ' ActiveDrawing leaves the previous title in place.
                Me.Title = ViewModelLocator.DlgService.ProductName & " - " & _activeDrawing.Title
                _activeDrawing.IsActive = True
            End If

            RaisePropertyChanged("ActiveDrawing")
            ' Other view models receive the new active drawing through this message, with this
            ' instance as sender; when ActiveDrawing is cleared, the message carries Nothing.
            Messenger.Default.Send(Of ApplicationMessage(Of DrawingVM))(New ApplicationMessage(Of DrawingVM)(ApplicationMessageType.ActiveDrawingChanged, Me, _activeDrawing))

        End Set
    End Property

    Private _ActiveContent As PaneVM = Nothing
    Public Property ActiveContent As PaneVM
        Get
            Return _ActiveContent
        End Get
        Set(value As PaneVM)
            ' This is checked before the equality test, so assigning Nothing always clears
            ' ActiveDrawing, even when ActiveContent is already Nothing.
            If value Is Nothing Then
                ActiveDrawing = Nothing
            End If

            If _ActiveContent Is value Then Exit Property

            If (_ActiveContent IsNot Nothing) AndAlso (_ActiveContent.IsActive = True) Then _ActiveContent.IsActive = False

            'now update
            _ActiveContent = value
            If _ActiveContent IsNot Nothing Then
                _ActiveContent.IsActive = True
                _ActiveContent.IsSelected = True
            End If

            ' Choosing a drawing pane also makes it the active drawing. Choosing a tool pane
            ' leaves ActiveDrawing as it was.
            If TypeOf _ActiveContent Is DrawingVM Then ActiveDrawing = DirectCast(_ActiveContent, DrawingVM)

            RaisePropertyChanged("ActiveContent")

        End Set
    End Property

    Private _title As String = ""
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' An unchanged value is not written again and raises no notification; the status
            ' properties below follow the same rule.
            If _title = value Then Exit Property

            _title = value
            RaisePropertyChanged("Title")

        End Set
    End Property

    Private _StatusIcon As StatusIcon = StatusIcon.Message
    Public Property StatusIcon As StatusIcon
        Get
            Return _StatusIcon
        End Get
        Set(value As StatusIcon)
            If _StatusIcon = value Then Exit Property

            _StatusIcon = value
            RaisePropertyChanged("StatusIcon")

        End Set
    End Property

    Private _StatusMessage As String = "Ready"
    Public Property StatusMessage As String
        Get
            Return _StatusMessage
        End Get
        Set(value As String)
            If _StatusMessage = value Then Exit Property

            _StatusMessage = value
            RaisePropertyChanged("StatusMessage")

        End Set
    End Property

    Private _StatusProgress As Integer = 0
    Public Property StatusProgress As Integer
        Get
            Return _StatusProgress
        End Get
        Set(value As Integer)
            If _StatusProgress = value Then Exit Property

            _StatusProgress = value
            RaisePropertyChanged("StatusProgress")

        End Set
    End Property

    Public ReadOnly Property MRU As List(Of String)
        Get
            ' Returns a copy, so callers cannot change the stored setting through this list.
            Return My.Settings.MRU.Cast(Of String).ToList
        End Get
    End Property
    Public ReadOnly Property Layouts As ApplicationLayout()
        Get
            Dim original As IEnumerable(Of ApplicationLayout)
            Dim user As IEnumerable(Of ApplicationLayout)
            Dim common As IEnumerable(Of ApplicationLayout)

            Dim files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.Layout.xml")
            ' Layout files in the program folder are listed first, except the one ending in
            ' Default.Layout.xml.
            original = files.Where(Function(f) Not f.EndsWith("Default.Layout.xml")).Select(Function(f) New ApplicationLayout(f, False))

            If Directory.Exists(General.APP_DATA_FOLDER_PATH) Then
                files = Directory.GetFiles(General.APP_DATA_FOLDER_PATH, "*.Layout.xml")
                user = files.Where(Function(f) Not f.EndsWith("Default.Layout.xml")).Select(Function(f) New ApplicationLayout(f, True))
                If user.Count > 0 Then
                    ' A single Nothing entry sits between the program layouts and the user
                    ' layouts. For example, two program layouts and one user layout give four
                    ' entries, with Nothing at index 2.
                    common = original.Concat(New ApplicationLayout(0) {}).Concat(user)
                Else
                    common = original
                End If
            Else
                common = original
            End If

            Return common.ToArray
        End Get
    End Property

#End Region

End Class
