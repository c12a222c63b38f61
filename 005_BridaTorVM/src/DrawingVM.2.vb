Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GalaSoft.MvvmLight.Command
Imports GalaSoft.MvvmLight.Messaging
Imports System.Xml.Serialization
Imports BridaTor.Common


Partial Public Class DrawingVM
    Inherits PaneVM
    Implements IDisposable

    Public Sub New(fp As String)
        Me.New()
        ' Blocks undo snapshots while the path is assigned, so any SaveStateAndMarkDirty call
        ' triggered meanwhile is ignored.
        SaveStateDisabled = True
        FullPath = fp
        SaveStateDisabled = False
    End Sub

    ''' <summary>
    ''' Template values are scaled by FactorToMM before FromUnits. The factor is 2.54 when the
    ''' unit is mm and 100 otherwise, so a template Left of 10 becomes 25.4 or 1000.
    ''' </summary>
    Public Sub InitPrintSettings(template As dsTemplates.TemplateRow)
        Dim FactorToMM As Double
        If ViewModelLocator.Main.Unit = LabelUnit.mm Then
            FactorToMM = 1 / 0.3937007874
        Else
            FactorToMM = 1 / 0.01
        End If
        With PrintSettings
            .LeftMargin = ViewModelLocator.Main.FromUnits(template.Left * FactorToMM)
            .RightMargin = ViewModelLocator.Main.FromUnits(template.Right * FactorToMM)
            .TopMargin = ViewModelLocator.Main.FromUnits(template.Top * FactorToMM)
            .BottomMargin = ViewModelLocator.Main.FromUnits(template.Bottom * FactorToMM)
            .PageWidth = ViewModelLocator.Main.FromUnits(template.PageWidth * FactorToMM)
            .PageHeight = ViewModelLocator.Main.FromUnits(template.PageHeight * FactorToMM)
            .Rows = template.Rows
            .Columns = template.Columns
        End With
        'set size to one from template
        Size.Width = ViewModelLocator.Main.FromUnits(template.LabelWidth * FactorToMM)
        Size.Height = ViewModelLocator.Main.FromUnits(template.LabelHeight * FactorToMM)
        ' Attached only after the margins, page size and grid are assigned, so those
        ' assignments do not reach PrintSettings_PropertyChanged through this subscription.
        AddHandler _PrintSettings.PropertyChanged, AddressOf PrintSettings_PropertyChanged
    End Sub


    Public Shared Function Parse(sXML As String, notifyProgress As Boolean, ByVal sPath As String) As DrawingVM
        Dim retVal As DrawingVM = Nothing
        ' Text containing "Size xmlns:" is treated as the old format, and Parse returns
        ' Nothing for it without throwing. Only a failed import of other text throws.
        If Not sXML.Contains("Size xmlns:") Then
            retVal = DrawingSerializer.ImportFromXML(sXML, False)
            If retVal Is Nothing Then
                Throw New Exception("Invalid badge Data, please reupload the badge")
            End If
        End If
        If retVal IsNot Nothing Then
            ' Written through the field so that initialization pushes no undo snapshots.
            retVal.mSaveStateDisabled = True
            InitializeDVM(retVal, sPath, "", notifyProgress)
            retVal.mSaveStateDisabled = False
            ' Set after InitializeDVM, which resets IsNew to False.
            retVal.IsNew = True
        End If

        Return retVal
    End Function

    Public Shared Function Open(filePath As String, notifyProgress As Boolean) As DrawingVM
        Dim drawing As DrawingVM = Nothing
        ' 29 characters is the exact length of the header string compared below. A shorter
        ' file leaves NUL characters in the buffer, so the comparison fails.
        Dim xpbheader = New Char(28) {}
        Using sr = New StreamReader(filePath)
            sr.Read(xpbheader, 0, 29)
        End Using
        If New String(xpbheader) = "<Drawing AppVersion=""1.0.0.0""" Then
            ' If the user declines, drawing stays Nothing and Open returns Nothing.
            If ViewModelLocator.DlgService.AskBooleanQuestion(
                            "Drawing files created with previous version of " & ViewModelLocator.DlgService.ProductName &
                            " must be converted to the new format. Do you want to perform conversion now?" &
                            Environment.NewLine & Environment.NewLine &
                            "Note: This operation will not affect your old file contents in any way.") Then
                Dim importer = New XPB1Importer()
                drawing = importer.Import(filePath)
                drawing.mSaveStateDisabled = True
                InitializeDVM(drawing, filePath, "", notifyProgress)
                drawing.mSaveStateDisabled = False
            End If
        Else
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 0, StatusIcon.Message)
            Dim tmpPath As String
            ' Repeats until the random name is not an existing folder, so extraction starts in
            ' a folder that did not exist.
            Do
                tmpPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Loop While Directory.Exists(tmpPath)
            Directory.CreateDirectory(tmpPath)
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 10, StatusIcon.Message)
            ' For .bdz and .xml the expected entry is the file's own name with a .xml
            ' extension, e.g. "Visitor.bdz" gives "Visitor.xml". Other extensions expect an
            ' entry with the unchanged file name.
            Dim saveToExtension As String = filePath
            Select Case Path.GetExtension(filePath).ToLower
                Case ".bdz", ".xml"
                    saveToExtension = Path.ChangeExtension(filePath, ".xml")
            End Select
            ' Every extension except .xml is treated as a zip archive. An .xml file is copied
            ' into the temp folder so that both cases read from there.
            If Not Path.GetExtension(filePath).ToLower = ".xml" Then
                System.IO.Compression.ZipFile.ExtractToDirectory(filePath, tmpPath)
            Else
                File.Copy(filePath, Path.Combine(tmpPath, Path.GetFileName(saveToExtension)))
            End If
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 30, StatusIcon.Message)
            Dim fileInArchive As String = Path.Combine(tmpPath, Path.GetFileName(saveToExtension))

            ' When the expected entry is absent, the first *.badge file returned by GetFiles
            ' is used. If there is none, the user is told and Open returns Nothing.
            If Not File.Exists(fileInArchive) Then
                Dim xml = Directory.GetFiles(tmpPath, "*.badge")
                If xml.Length > 0 Then
                    fileInArchive = xml(0)
                Else
                    ViewModelLocator.DlgService.ShowMessage("There was an error trying to open the selected badge file. The badge file is corrupt.",
                                           True)
                    Return Nothing
                End If
            End If
            Dim badgeD = File.ReadAllText(fileInArchive)

            ' Maps the older namespace name in the serialized text to BridaTor.VM. The recovery
            ' calls below re-read the file, so they get the text without this mapping.
            If badgeD.Contains("BD_Desktop_VM") Then badgeD = badgeD.Replace("BD_Desktop_VM", "BridaTor.VM")

            ' Text containing "Size xmlns:" is the old format. A drawing recovered here is
            ' returned without InitializeDVM, so Open does not set its path, temp folder or
            ' data source.
            If badgeD.Contains("Size xmlns:") Then
                If ViewModelLocator.DlgService.AskBooleanQuestion("File appears to be in old format. Try to recover the file?") Then
                    drawing = DrawingSerializer.ImportFromXML(File.ReadAllText(fileInArchive), True)
                    If drawing Is Nothing Then ViewModelLocator.DlgService.ShowMessage("Badge file could not be recovered.", True)
                End If
            Else
                ' The second argument is True only on the recovery attempts.
                drawing = DrawingSerializer.ImportFromXML(badgeD, False)
                Dim loadSuccess = False
                If drawing Is Nothing Then
                    If ViewModelLocator.DlgService.AskBooleanQuestion(
                                "Errors were encountered while opening the file. Try to recover the file?") Then
                        drawing = DrawingSerializer.ImportFromXML(File.ReadAllText(fileInArchive), True)
                        If drawing Is Nothing Then
                            ViewModelLocator.DlgService.ShowMessage("Badge file could not be recovered.", True)
                        Else
                            loadSuccess = True
                        End If
                    End If
                Else
                    loadSuccess = True
                End If
                If loadSuccess Then
                    drawing.mSaveStateDisabled = True
                    InitializeDVM(drawing, filePath, tmpPath, notifyProgress)
                    drawing.mSaveStateDisabled = False
                End If
            End If
        End If

        Return drawing
    End Function

    ''' <summary>
    ''' Only progress is reported when dvm is Nothing. Tables are refreshed before data is
    ''' fetched. The drawing is attached to its data source only when the source has none.
    ''' </summary>
    Private Shared Sub InitializeDVM(dvm As DrawingVM, filePath As String, tmpPath As String,
                                     notifyProgress As Boolean)
        If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 50, StatusIcon.Message)
        If dvm IsNot Nothing Then
            dvm.Selection.Clear()
            dvm.IsNew = False
            dvm.FullPath = filePath
            If dvm.DataSource.Drawing Is Nothing Then
                dvm.DataSource.Drawing = dvm
            End If
            dvm.TempPath = tmpPath
            If notifyProgress _
                Then ViewModelLocator.Main.NotifyStatusUpdate("Fetching data from source", 70, StatusIcon.Message)

            If dvm.DataSource.RefreshTablesCommand.CanExecute(Nothing) Then _
                                  dvm.DataSource.RefreshTablesCommand.Execute(Nothing)
            If dvm.DataSource.GetDataCommand.CanExecute(Nothing) Then dvm.DataSource.GetDataCommand.Execute(True)

        End If
    End Sub


    ''' <summary>
    ''' Pushes the base undo entry. Every snapshot is the drawing exported to XML and
    ''' compressed.
    ''' </summary>
    Friend Sub SaveInitialState()
        Dim m As String = CreateMemento()
        Dim zipped() As Byte = Compression.Zip(m)
        mUndoStack.Push(New Memento() With {.TimeStamp = DateTime.Now, .Description = "Drawing created", .Data = zipped})
    End Sub


    ''' <summary>
    ''' Keeps the property assignments made during deserialization from pushing undo entries
    ''' until OnDeserialized.
    ''' </summary>
    <OnDeserializing> Private Sub OnDeserializing(c As StreamingContext)
        SaveStateDisabled = True
    End Sub


    <OnDeserialized> Private Sub OnDeserialized(c As StreamingContext)
        SaveStateDisabled = False
    End Sub

    ''' <summary>
    ''' All layers belonging to the drawing object (both face-up and face-down)
    ''' </summary>
    <Browsable(False)> <DataMember(Order:=1)> Public Property Layers As List(Of Layer)
        Get
            Return _Layers
        End Get
        Set
            ' Raises notifications without comparing values, so assigning the same list still
            ' refreshes the derived side lists and commands.
            _Layers = Value
            RaisePropertyChanged("FrontLayers")
            RaisePropertyChanged("BackLayers")
            RaisePropertyChanged("FrontChildren")
            RaisePropertyChanged("BackChildren")
            RaisePropertyChanged("Selection")
            UpdateCommands()
        End Set
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FrontLayers As List(Of Layer)
        Get
            ' Builds a new list on each call, topmost (highest ZOrder) first. Adding to or
            ' removing from it does not change _Layers.
            Return (From l In _Layers Where l.IsFront Order By l.ZOrder Descending).ToList
        End Get
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property BackLayers As List(Of Layer)
        Get
            Return (From l In _Layers Where l.IsFront = False Order By l.ZOrder Descending).ToList
        End Get
    End Property

    ''' <summary>
    ''' All layers which belong to the face-up side
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FaceupLayers As List(Of Layer)
        Get
            ' Relative to the side currently shown, kept in _Layers order without sorting.
            Return (From l In _Layers Where l.IsFront = _IsFront).ToList
        End Get
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FacedownLayers As List(Of Layer)
        Get
            Return (From l In _Layers Where l.IsFront <> _IsFront).ToList
        End Get
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public Property [IsNew] As Boolean
        Get
            Return _isNew
        End Get
        Set
            If _isNew <> Value Then
                _isNew = Value
                RaisePropertyChanged("IsNew")
            End If
        End Set
    End Property


    ''' <summary>
    ''' True if the drawing has unsaved changes
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set
            If _isDirty <> Value Then
                _isDirty = Value
                RaisePropertyChanged("IsDirty")
                RaisePropertyChanged("CanClose")
                SaveCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public Property CloseContainsCancel As Boolean
        Get
            Return _CloseContainsCancel
        End Get
        Set
            ' Stored without change notification.
            If _CloseContainsCancel <> Value Then _CloseContainsCancel = Value
        End Set
    End Property

    <XmlIgnore, IgnoreDataMember>
    <Browsable(False)> Public ReadOnly Property CanClose As Boolean
        Get
            Return Not _isDirty
        End Get
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public Property FullPath As String
        Get
            Return _fullPath
        End Get
        Set
            ' Title follows the path only when the path is non-empty, so clearing the path
            ' keeps the previous title.
            If _fullPath <> Value Then
                _fullPath = Value
                If Not String.IsNullOrEmpty(_fullPath) Then Title = Path.GetFileNameWithoutExtension(Me.FullPath)
                RaisePropertyChanged("FullPath")
                RaisePropertyChanged("IsDirty")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flipping face-up or face-down
    ''' </summary>
    Public Property IsFront As Boolean
        Get
            Return _IsFront
        End Get
        Set
            If _IsFront <> Value Then
                _IsFront = Value
                ' Assigned through the field, so the SelectedLayer setter and its side check
                ' do not run again.
                If _IsFront Then
                    If _SelectedLayer IsNot _activeLayer Then
                        _SelectedLayer = _activeLayer
                        RaisePropertyChanged("SelectedLayer")
                    End If
                ElseIf _SelectedLayer IsNot _activeLayerBack Then
                    _SelectedLayer = _activeLayerBack
                    RaisePropertyChanged("SelectedLayer")
                End If
                ' Skipped while snapshots are disabled and during SetMemento, so loading and
                ' undo change sides without animation.
                If Not SaveStateDisabled AndAlso Not _InSetMemento Then
                    Messenger.Default.Send(New ApplicationMessage(ApplicationMessageType.Flipping, Me))
                    mFlipAnimationStarted = True
                End If
                ' Runs about 100 ms later without being awaited, and reads _IsFront at that
                ' moment rather than the value set here.
                Task.Delay(100).ContinueWith(
                    Sub()
                        FlipSideViewModel.SetIsOppositeFlipSide(ViewModelLocator.FlipSide, Not _IsFront)
                    End Sub)

                RaisePropertyChanged("IsFront")
                RaisePropertyChanged("Selection")
            End If
        End Set
    End Property


    Public Property ActiveLayer As Layer
        Get
            Return _activeLayer
        End Get
        Set
            If _activeLayer IsNot Value Then
                _activeLayer = Value
                RaisePropertyChanged("ActiveLayer")
            End If
        End Set
    End Property

    Public Property ActiveLayerBack As Layer
        Get
            Return _activeLayerBack
        End Get
        Set
            If _activeLayerBack IsNot Value Then
                _activeLayerBack = Value
                RaisePropertyChanged("ActiveLayerBack")
            End If
        End Set
    End Property

    Public Property SelectedLayer As Layer
        Get
            Return _SelectedLayer
        End Get
        Set
            If _SelectedLayer IsNot Value Then
                _SelectedLayer = Value
                RaisePropertyChanged(NameOf(SelectedLayer))
                BringLayerForwardCommand.RaiseCanExecuteChanged()
                SendLayerBackwardCommand.RaiseCanExecuteChanged()

                ' Selecting a layer on the other side flips the drawing to that side. Nothing
                ' never triggers a flip.
                If _SelectedLayer IsNot Nothing AndAlso _SelectedLayer.IsFront <> _IsFront Then
                    IsFront = _SelectedLayer.IsFront
                End If
            End If
        End Set
    End Property

    Public Property HGuides As ObservableCollection(Of ValueByRef(Of Double))
        Get
            Return _HGuides
        End Get
        Set
            If _HGuides IsNot Value Then
                _HGuides = Value
                RaisePropertyChanged(NameOf(HGuides))
            End If
        End Set
    End Property

    Public Property VGuides As ObservableCollection(Of ValueByRef(Of Double))
        Get
            Return _VGuides
        End Get
        Set
            If _VGuides IsNot Value Then
                _VGuides = Value
                RaisePropertyChanged(NameOf(VGuides))
            End If
        End Set
    End Property

    Public Property SnapToGuides As Boolean
        Get
            Return _SnapToGuides
        End Get

        Set
            If Not _SnapToGuides = Value Then
                _SnapToGuides = Value
                RaisePropertyChanged(NameOf(SnapToGuides))
            End If
        End Set
    End Property

    Public Property LivePrintExpressionBindings As Dictionary(Of String, String)
        Get
            Return _LivePrintExpressionBindings
        End Get
        Set
            _LivePrintExpressionBindings = Value
        End Set
    End Property

    Private Sub CopyCurrentSelection()
        ' Stored under the private "XPBSelection" format. The paste count restarts for the new
        ' clipboard content.
        Dim xmlstring As String = DrawingSerializer.ExportToXML(Me, True)
        Clipboard.Clear()
        Clipboard.SetData("XPBSelection", xmlstring)
        mSuccessivePasteCount = 0
        PasteCommand.RaiseCanExecuteChanged()
    End Sub


    Private Sub DeleteCurrentSelection()
        Dim s = Selection.CurrentSelection
        ' If any selected object is being transformed by the user, nothing is deleted.
        If Not s.Any(Function(selected) selected.IsUserTransforming) Then
            For Each dObj In s
                If Not dObj.IsUserTransforming Then
                    Dim L = GetLayer(dObj)
                    ' Objects found in no layer are skipped.
                    L?.RemoveDrawingObject(dObj)
                End If
            Next
            ' The snapshot is taken after removal, so it records the drawing without the
            ' deleted objects.
            If s.Count = 1 Then
                SaveStateAndMarkDirty(s(0), "", "Object deleted")
            Else
                SaveStateAndMarkDirty(Nothing, "", "Multiple objects deleted")
            End If
            RaisePropertyChanged("FaceupChildren")
            RaisePropertyChanged("FrontLayers")
            RaisePropertyChanged("BackLayers")
            _Selection.Clear()
            ' Renumbers only the children of ActiveLayer.
            UpdateZIndex()
        End If
    End Sub


    Private Function GetLayer(dObj As DrawingObject) As Layer
        Return _Layers.FirstOrDefault(Function(lr) lr.Children.Contains(dObj))
    End Function


    ''' <summary>
    ''' Requires ActiveLayer to be set. Renumbers to 0..n-1 keeping the order, e.g. ZOrders 3,
    ''' 7, 12 become 0, 1, 2. An empty layer runs no iteration; more than 32768 children
    ''' overflow the Short conversion.
    ''' </summary>
    Private Sub UpdateZIndex()
        Dim ordered = (From item In ActiveLayer.Children Order By item.ZOrder Select item).ToList
        For i As Short = 0 To CShort(ordered.Count - 1)
            ordered(i).ZOrder = i
        Next
    End Sub


    ''' <summary>
    ''' Uses Location and Size only, so rotation is ignored. Objects at (10,20) sized 30x40 and
    ''' at (50,5) sized 10x10 give a rect from (10,5) to (60,60). An empty sequence gives no
    ''' usable rectangle.
    ''' </summary>
    Private Shared Function GetBoundingRectangle(items As IEnumerable(Of DrawingObject)) As Rect
        Dim xmin = Double.MaxValue
        Dim ymin = Double.MaxValue
        Dim xmax = Double.MinValue
        Dim ymax = Double.MinValue

        For Each itm In items
            xmin = Math.Min(itm.Location.X, xmin)
            ymin = Math.Min(itm.Location.Y, ymin)
            xmax = Math.Max(itm.Location.X + itm.Size.Width, xmax)
            ymax = Math.Max(itm.Location.Y + itm.Size.Height, ymax)
        Next
        Return New Rect(New Point(xmin, ymin), New Point(xmax, ymax))
    End Function

    ''' <summary>
    ''' Compares the group roots by reference.
    ''' </summary>
    Private Function BelongToSameGroup(item1 As DrawingObject, item2 As DrawingObject) As Boolean
        Dim gr1 = CType(GetGroupRoot(item1), DrawingObject)
        Dim gr2 = CType(GetGroupRoot(item2), DrawingObject)
        Return gr1 Is gr2
    End Function


    ''' <summary>
    ''' Size is rounded to whole pixels at 96 DPI, one pixel per device-independent unit.
    ''' Drawing through a VisualBrush puts the element at the origin, so its offset in the
    ''' parent does not shift the image.
    ''' </summary>
    Public Shared Sub CopyUIElementToClipboard(element As FrameworkElement)
        Dim width As Integer = CInt(element.ActualWidth)
        Dim height As Integer = CInt(element.ActualHeight)
        Dim bmpCopy = New RenderTargetBitmap(width, height, 96, 96, PixelFormats.[Default])
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            Dim vb = New VisualBrush(element)
            dc.DrawRectangle(vb, Nothing, New Rect(New Point(), New Size(width, height)))
        End Using
        bmpCopy.Render(dv)
        Clipboard.SetImage(bmpCopy)
    End Sub

    ''' <summary>
    ''' Does nothing while snapshots are disabled. Geometry changes from a DrawingObject are
    ''' recorded only when it is not being transformed by the user. Any other sender, or
    ''' Nothing, always records.
    ''' </summary>
    Public Sub SaveStateAndMarkDirty(sender As Object, prop As String, description As String)
        If Not SaveStateDisabled Then
            Dim save = False

            If sender IsNot Nothing Then

                If TypeOf sender Is DrawingObject Then
                    If prop = "Location" OrElse prop = "Size" OrElse prop = "Rotation" OrElse prop = "PivotX" OrElse
                            prop = "PivotY" OrElse prop = "X1" OrElse prop = "X2" OrElse prop = "Y1" OrElse
                            prop = "Y2" Then
                        If Not CType(sender, DrawingObject).IsUserTransforming Then save = True
                    Else
                        save = True
                    End If
                Else
                    save = True
                End If
            Else
                save = True
            End If

            If save Then
                ' An empty description is built from the sender's name, or from its Type when
                ' it has no name. For example, an object "Logo" with prop "PivotX" gives "Logo
                ' Pivot changed".
                If description = "" Then
                    Dim m As String = ""
                    If TypeOf sender Is DrawingObject Then
                        If String.IsNullOrEmpty(CType(sender, DrawingObject).Name) Then
                            m = CType(sender, DrawingObject).Type & " "
                        Else
                            m = CType(sender, DrawingObject).Name & " "
                        End If

                    ElseIf TypeOf sender Is Layer Then
                        If String.IsNullOrEmpty(CType(sender, Layer).Name) Then
                            m = "Layer "
                        Else
                            m = CType(sender, Layer).Name & " "
                        End If
                    ElseIf TypeOf sender Is DrawingVM Then
                        m = CType(sender, DrawingVM).Title & " "
                    End If
                    If prop = "PivotX" OrElse prop = "PivotY" Then prop = "Pivot"
                    description = m & prop & " changed"
                End If
                ' Each entry holds the whole drawing, not a difference.
                Dim mem As String = CreateMemento()
                Dim zipped As Byte() = Compression.Zip(mem)
                mUndoStack.Push(New Memento() With {.TimeStamp = DateTime.Now, .Description = description, .Data = zipped})
                RaisePropertyChanged("UndoStack")
                UndoCommand.RaiseCanExecuteChanged()
                RedoCommand.RaiseCanExecuteChanged()
                IsDirty = True
            End If
        End If


    End Sub

    <XmlIgnore, IgnoreDataMember>
    Public Property UndoStack As UndoRedoObservableCollection(Of Memento)
        Friend Set
            mUndoStack = Value
        End Set
        Get
            Return mUndoStack
        End Get
    End Property

    Private Property SaveStateDisabled As Boolean
        Get
            Return mSaveStateDisabled
        End Get
        Set
            mSaveStateDisabled = Value
        End Set
    End Property

    Private Function CreateMemento() As String
        Return DrawingSerializer.ExportToXML(Me, False)
    End Function

    ''' <summary>
    ''' Restores a snapshot by copying its values onto this instance. Layers are assigned before
    ''' ActiveLayer and ActiveLayerBack, and those before IsFront, so the IsFront setter picks
    ''' the selected layer from the restored layers. If the snapshot cannot be imported, nothing
    ''' changes.
    ''' </summary>
    Private Sub SetMemento(mem As String)
        ' While this is set, a side change made by the restore sends no Flipping message and
        ' starts no flip animation.
        _InSetMemento = True
        Dim dvm = DrawingSerializer.ImportFromXML(mem, False)
        If dvm IsNot Nothing Then
            Field1SelectedIndex = dvm.Field1SelectedIndex
            Field2SelectedIndex = dvm.Field2SelectedIndex
            FrontSideOpacity = dvm.FrontSideOpacity
            SnapToGrid = dvm.SnapToGrid
            DefaultFontFamilyAsString = dvm.DefaultFontFamilyAsString
            DefaultFontSize = dvm.DefaultFontSize
            IsDirty = dvm.IsDirty
            SnapToGuides = dvm.SnapToGuides
            Size = dvm.Size
            Title = dvm.Title
            Zoom = dvm._Zoom
            PrintSettings = dvm.PrintSettings
            DataSource = dvm.DataSource
            MatchedPhotosSerialized = dvm.MatchedPhotosSerialized
            Layers = dvm._Layers
            ActiveLayer = dvm._activeLayer
            ActiveLayerBack = dvm._activeLayerBack

            IsFront = dvm.IsFront
            HGuides = dvm.HGuides
            VGuides = dvm.VGuides

            ' Set explicitly because IsFront may not have changed, and its setter only updates
            ' the selected layer on a change.
            SelectedLayer = If(IsFront, ActiveLayer, ActiveLayerBack)

            ' The restored objects come from a fresh import, so undo tracking has to be
            ' attached to them here.
            For Each itm In FrontChildren.Concat(BackChildren)
                AddHandler itm.PropertyChanged, Sub(sender, e) SaveStateOnObjectPropertyChange(itm, e.PropertyName)
            Next
        End If
        _InSetMemento = False
    End Sub

    Friend Sub SaveStateOnObjectPropertyChange(item As DrawingObject, prop As String)
        ' Selection changes never create undo entries. This list is wider than the one in
        ' SaveStateAndMarkDirty, so MinX, MaxY, Width and similar are also skipped during a
        ' user transform.
        If prop <> "IsSelected" Then
            If prop = "Location" OrElse prop = "Size" OrElse prop = "Rotation" OrElse prop = "X1" OrElse prop = "X2" OrElse
                prop = "Y1" OrElse prop = "Y2" OrElse prop = "MinX" OrElse prop = "MinY" OrElse prop = "MaxX" OrElse
                prop = "MaxY" OrElse prop = "Width" OrElse prop = "Height" OrElse prop = "PivotX" OrElse
                prop = "PivotY" Then
                If Not item.IsUserTransforming Then
                    SaveStateAndMarkDirty(item, prop, "")
                End If
            Else
                SaveStateAndMarkDirty(item, prop, "")
            End If
        End If
    End Sub

End Class
