Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.Command
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common

Partial Public Class DrawingVM

    Private _SelectedPhoto As PhotoItem

    ''' <summary>
    ''' The photo picked in the photos pane's list of unmatched photos.
    ''' </summary>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SelectedPhoto As PhotoItem
        Get
            Return _SelectedPhoto
        End Get
        Set(value As PhotoItem)
            If _SelectedPhoto IsNot value Then
                _SelectedPhoto = value
                RaisePropertyChanged("SelectedPhoto")
                RemoveSelectedPhotosCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each paste moves its objects this much further right and down than the one before.
    ''' </summary>
    Private Const PASTE_OFFSET As Double = 10

    ''' <summary>
    ''' Creates the drawing's commands; called from the constructor.
    ''' </summary>
    Private Sub InitializeCommands()
        ' document
        SaveCommand = New RelayCommand(Of Boolean)(AddressOf Save_Executed, Function(notifyProgress) IsDirty, False)
        SaveAsCommand = New RelayCommand(Of Boolean)(AddressOf SaveAs_Executed, Function(notifyProgress) True, False)
        CloseCommand = New RelayCommand(AddressOf Close_Executed, Function() True, False)
        ExportToBitmapCommand = New RelayCommand(AddressOf ExportToBitmap_Executed, Function() True, False)
        PrintCommand = New RelayCommand(AddressOf Print_Executed, Function() True, False)
        PrintPreviewCommand = New RelayCommand(AddressOf PrintPreview_Executed, Function() True, False)
        PrintBatchCommand = New RelayCommand(AddressOf PrintBatch_Executed, Function() HasRowsSelectedForPrinting(), False)
        PrintPreviewBatchCommand = New RelayCommand(AddressOf PrintPreviewBatch_Executed, Function() HasRowsSelectedForPrinting(), False)
        PrintBatchWithConfigCommand = New RelayCommand(Of PageSettings)(AddressOf PrintBatchWithConfig_Executed, Function(settings) HasRowsSelectedForPrinting(), False)

        ' editing
        UndoCommand = New RelayCommand(AddressOf Undo_Executed, Function() mUndoStack IsNot Nothing AndAlso mUndoStack.CanUndo, False)
        RedoCommand = New RelayCommand(AddressOf Redo_Executed, Function() mUndoStack IsNot Nothing AndAlso mUndoStack.CanRedo, False)
        CutCommand = New RelayCommand(AddressOf Cut_Executed, Function() Selection.IsSelected, False)
        CopyCommand = New RelayCommand(AddressOf CopyCurrentSelection, Function() Selection.IsSelected, False)
        PasteCommand = New RelayCommand(AddressOf Paste_Executed, Function() Clipboard.ContainsData("XPBSelection"), False)
        DeleteCommand = New RelayCommand(AddressOf DeleteCurrentSelection, Function() Selection.IsSelected, False)
        SelectAllCommand = New RelayCommand(AddressOf SelectAll_Executed, Function() True, False)
        ClearSelectionCommand = New RelayCommand(AddressOf ClearSelection_Executed, Function() Selection.IsSelected, False)
        MoveSelectionByOffsetCommand = New RelayCommand(Of Point)(AddressOf MoveSelectionByOffset_Executed, Function(offset) Selection.IsSelected, False)
        AddDrawingObjectCommand = New RelayCommand(Of Tuple(Of DrawingObject, Boolean))(AddressOf AddDrawingObject_Executed, Function(p) p IsNot Nothing AndAlso p.Item1 IsNot Nothing, False)
        ClearDrawingObjectsCommand = New RelayCommand(AddressOf ClearDrawingObjects_Executed, Function() FaceupLayers.Any(Function(l) l.Children.Count > 0), False)

        ' photos
        ImportPhotosCommand = New RelayCommand(AddressOf ImportPhotos_Executed, Function() True, False)
        RemoveSelectedPhotosCommand = New RelayCommand(AddressOf RemoveSelectedPhotos_Executed, Function() SelectedPhoto IsNot Nothing, False)
        CreatePhotoMappingsForSelectedRowsCommand = New RelayCommand(AddressOf CreatePhotoMappingsForSelectedRows_Executed,
                                                                     Function() OrphanPhotos IsNot Nothing AndAlso OrphanPhotos.Count > 0 AndAlso
                                                                         (Field1SelectedIndex > 0 OrElse Field2SelectedIndex > 0) AndAlso HasRowsSelectedForPrinting(), False)
        ResetAllMappingsCommand = New RelayCommand(AddressOf ResetAllMappings_Executed, Function() True, False)

        ' arranging
        BringForwardCommand = New RelayCommand(AddressOf BringForward_Executed, Function() Selection.IsSelected, False)
        BringToFrontCommand = New RelayCommand(AddressOf BringToFront_Executed, Function() Selection.IsSelected, False)
        SendBackwardCommand = New RelayCommand(AddressOf SendBackward_Executed, Function() Selection.IsSelected, False)
        SendToBackCommand = New RelayCommand(AddressOf SendToBack_Executed, Function() Selection.IsSelected, False)
        AlignTopCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned top", Nothing, 0), Function() GetArrangeUnits().Count >= 2, False)
        AlignVerticalCentersCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned middle", Nothing, 0.5), Function() GetArrangeUnits().Count >= 2, False)
        AlignBottomCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned bottom", Nothing, 1), Function() GetArrangeUnits().Count >= 2, False)
        AlignLeftCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned left", 0, Nothing), Function() GetArrangeUnits().Count >= 2, False)
        AlignHorizontalCentersCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned center", 0.5, Nothing), Function() GetArrangeUnits().Count >= 2, False)
        AlignRightCommand = New RelayCommand(Sub() AlignToSelection("Objects aligned right", 1, Nothing), Function() GetArrangeUnits().Count >= 2, False)
        DistributeHorizontalCommand = New RelayCommand(Sub() Distribute(True), Function() GetArrangeUnits().Count >= 3, False)
        DistributeVerticalCommand = New RelayCommand(Sub() Distribute(False), Function() GetArrangeUnits().Count >= 3, False)
        MakeSameWidthsCommand = New RelayCommand(Sub() MakeSameSize(True, False), Function() CanMakeSameSize(), False)
        MakeSameHeightsCommand = New RelayCommand(Sub() MakeSameSize(False, True), Function() CanMakeSameSize(), False)
        MakeSameWidthsAndHeightsCommand = New RelayCommand(Sub() MakeSameSize(True, True), Function() CanMakeSameSize(), False)
        CenterInPageHorizontallyCommand = New RelayCommand(Sub() CenterInPage(True), Function() ArrangeableSelection.Any, False)
        CenterInPageVerticallyCommand = New RelayCommand(Sub() CenterInPage(False), Function() ArrangeableSelection.Any, False)
        StretchHorizontallyCommand = New RelayCommand(Sub() StretchToPage(True), Function() ArrangeableSelection.Any, False)
        StretchVerticallyCommand = New RelayCommand(Sub() StretchToPage(False), Function() ArrangeableSelection.Any, False)
        DockCommand = New RelayCommand(Of DockSide)(AddressOf Dock_Executed, Function(side) ArrangeableSelection.Any, False)

        ' layers and view
        AddLayerCommand = New RelayCommand(Of Boolean)(AddressOf AddLayer_Executed, Function(isFront) True, False)
        DeleteLayerCommand = New RelayCommand(Of Layer)(AddressOf DeleteLayer_Executed,
                                                       Function(l)
                                                           l = If(l, SelectedLayer)
                                                           Return l IsNot Nothing AndAlso _Layers.Where(Function(x) x.IsFront = l.IsFront).Count > 1
                                                       End Function, False)
        BringLayerForwardCommand = New RelayCommand(Of Layer)(AddressOf BringLayerForward_Executed, Function(l) GetNeighbourLayer(If(l, SelectedLayer), True) IsNot Nothing, False)
        SendLayerBackwardCommand = New RelayCommand(Of Layer)(AddressOf SendLayerBackward_Executed, Function(l) GetNeighbourLayer(If(l, SelectedLayer), False) IsNot Nothing, False)
        MakeLayerActiveCommand = New RelayCommand(Of Layer)(AddressOf MakeLayerActive_Executed, Function(l) If(l, SelectedLayer) IsNot Nothing, False)
        SetZoomCommand = New RelayCommand(Of Double)(AddressOf SetZoom_Executed, Function(value) value > 0, False)
    End Sub

#Region " Document "

    ''' <summary>
    ''' The Boolean says whether progress is shown on the status bar, as with Open: menu commands
    ''' pass True, while Save All and the crash handler pass False or Nothing.
    ''' </summary>
    Private Sub Save_Executed(notifyProgress As Boolean)
        SaveDrawing(IsNew, notifyProgress)
    End Sub

    Private Sub SaveAs_Executed(notifyProgress As Boolean)
        SaveDrawing(True, notifyProgress)
    End Sub

    ''' <summary>
    ''' Writes the drawing in the form Open reads back: a .xml path gets the serialized text as
    ''' is, any other path a zip archive holding it under the name Open looks for. Returns False
    ''' when the user cancels the file dialog or the file cannot be written.
    ''' </summary>
    Private Function SaveDrawing(askForPath As Boolean, notifyProgress As Boolean) As Boolean
        Dim filePath As String = FullPath
        If askForPath OrElse String.IsNullOrEmpty(filePath) Then
            Dim initDir As String = ""
            Dim fileName As String = ""
            If Not String.IsNullOrEmpty(FullPath) Then
                initDir = Path.GetDirectoryName(FullPath)
                fileName = Path.GetFileName(FullPath)
            End If
            filePath = ViewModelLocator.DlgService.ShowSave(FileFilterType.Drawing, initDir, "Save Drawing", fileName)
            If filePath = "" Then Return False
        End If

        Try
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Saving drawing", 0, StatusIcon.Message)
            Dim xml As String = DrawingSerializer.ExportToXML(Me, False)
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Saving drawing", 50, StatusIcon.Message)
            If Path.GetExtension(filePath).ToLower = ".xml" Then
                File.WriteAllText(filePath, xml)
            Else
                ' Open expects "<name>.xml" inside a .bdz and the file's own name inside any
                ' other archive.
                Dim entryName As String = Path.GetFileName(filePath)
                If Path.GetExtension(filePath).ToLower = ".bdz" Then entryName = Path.ChangeExtension(entryName, ".xml")
                Dim tmpPath As String
                Do
                    tmpPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                Loop While Directory.Exists(tmpPath)
                Dim tmpZip As String = tmpPath & ".zip"
                Directory.CreateDirectory(tmpPath)
                Try
                    File.WriteAllText(Path.Combine(tmpPath, entryName), xml)
                    ' Built aside and copied over, so a failed save leaves the old file whole.
                    System.IO.Compression.ZipFile.CreateFromDirectory(tmpPath, tmpZip)
                    File.Copy(tmpZip, filePath, True)
                Finally
                    If File.Exists(tmpZip) Then File.Delete(tmpZip)
                    Directory.Delete(tmpPath, True)
                End Try
            End If

            ' The property changes below are no edits, so they push no undo entry.
            Dim wasDisabled As Boolean = SaveStateDisabled
            SaveStateDisabled = True
            FullPath = filePath
            IsNew = False
            IsDirty = False
            SaveStateDisabled = wasDisabled
            ViewModelLocator.Main.AddToMRU(filePath)
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Done", 100, StatusIcon.Message)
            Return True
        Catch ex As Exception
            ViewModelLocator.DlgService.ShowMessage("The drawing could not be saved: " & ex.Message, True)
            Return False
        Finally
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusDefault()
        End Try
    End Function

    ''' <summary>
    ''' MainWindowVM removes and disposes the drawing on DrawingClosed.
    ''' </summary>
    Private Sub Close_Executed()
        If CloseInternal() Then
            Messenger.Default.Send(New ApplicationMessage(ApplicationMessageType.DrawingClosed, Me))
        End If
    End Sub

    ''' <summary>
    ''' The main window finds this drawing's canvas and saves it as a PNG.
    ''' </summary>
    Private Sub ExportToBitmap_Executed()
        Messenger.Default.Send(New ApplicationMessage(Of DrawingVM)(ApplicationMessageType.SaveAsImage, Me))
    End Sub

    Private Sub Print_Executed()
        SendPrintMessage(ApplicationMessageType.PrintDrawing, True, Nothing)
    End Sub

    Private Sub PrintPreview_Executed()
        SendPrintMessage(ApplicationMessageType.PrintPreview, True, Nothing)
    End Sub

    Private Sub PrintBatch_Executed()
        SendPrintMessage(ApplicationMessageType.PrintDrawing, False, Nothing)
    End Sub

    Private Sub PrintPreviewBatch_Executed()
        SendPrintMessage(ApplicationMessageType.PrintPreview, False, Nothing)
    End Sub

    Private Sub PrintBatchWithConfig_Executed(settings As PageSettings)
        SendPrintMessage(ApplicationMessageType.PrintDrawingWithPageSettings, False, settings)
    End Sub

    ''' <summary>
    ''' DrawingPrinter handles these. The designer version prints the design once with its
    ''' designer data; the batch version prints one badge per row selected for printing.
    ''' </summary>
    Private Sub SendPrintMessage(type As ApplicationMessageType, designerVersion As Boolean, settings As PageSettings)
        Messenger.Default.Send(New ApplicationMessage(Of PrintMessageArgs)(type,
                               New PrintMessageArgs With {.Drawing = Me, .DesignerVersion = designerVersion,
                                                          .Settings = settings, .RaiseExceptionOnError = RaiseExceptionOnError}))
    End Sub

    Private Function HasRowsSelectedForPrinting() As Boolean
        Return DataSource IsNot Nothing AndAlso DataSource.Table IsNot Nothing AndAlso Not DataSource.Table.IsSelectionEmpty
    End Function

#End Region

#Region " Editing "

    ''' <summary>
    ''' The snapshots hold the whole drawing, so a step back restores the previous entry whole.
    ''' </summary>
    Private Sub Undo_Executed()
        Dim mem = mUndoStack.Undo()
        If mem IsNot Nothing Then RestoreMemento(mem)
    End Sub

    Private Sub Redo_Executed()
        Dim mem = mUndoStack.Redo()
        If mem IsNot Nothing Then RestoreMemento(mem)
    End Sub

    Private Sub RestoreMemento(mem As Memento)
        ' The restore sets many properties; none of them may push a snapshot, which would cut off
        ' the entries that Redo still needs.
        Dim wasDisabled As Boolean = SaveStateDisabled
        Dim oldSource As DataSource = DataSource
        SaveStateDisabled = True
        SetMemento(Compression.Unzip(mem.Data))
        ' A snapshot holds the data source's settings, not its rows. The loaded rows (and their
        ' print ticks) stay when the settings are those of the snapshot; other settings are
        ' read again, as Open does.
        If oldSource IsNot Nothing AndAlso DataSource IsNot Nothing AndAlso DataSource IsNot oldSource Then
            If ReadsSameSource(DataSource, oldSource) Then
                DataSource = oldSource
            Else
                If DataSource.RefreshTablesCommand.CanExecute(Nothing) Then DataSource.RefreshTablesCommand.Execute(Nothing)
                If DataSource.GetDataCommand.CanExecute(Nothing) Then DataSource.GetDataCommand.Execute(Nothing)
            End If
        End If
        IsDirty = True
        SaveStateDisabled = wasDisabled
        ' SetMemento hooks the restored objects for undo only.
        For Each itm In FrontChildren.Concat(BackChildren)
            WatchSelection(itm)
        Next
        RaisePropertyChanged("UndoStack")
        UndoCommand.RaiseCanExecuteChanged()
        RedoCommand.RaiseCanExecuteChanged()
        UpdateCommands()
    End Sub

    Private Shared Function ReadsSameSource(a As DataSource, b As DataSource) As Boolean
        Return a.SelectedProvider = b.SelectedProvider AndAlso a.ConnectionString = b.ConnectionString AndAlso
            a.IsQuery = b.IsQuery AndAlso a.Query = b.Query AndAlso a.SelectedTable = b.SelectedTable AndAlso
            Nullable.Equals(a.TextFileHasHeaders, b.TextFileHasHeaders)
    End Function

    Private Sub Cut_Executed()
        CopyCurrentSelection()
        DeleteCurrentSelection()
    End Sub

    ''' <summary>
    ''' Pastes what Copy or the assets library put on the clipboard into the active layer, each
    ''' paste since the last copy shifted further, and leaves the pasted objects selected.
    ''' </summary>
    Private Sub Paste_Executed()
        Dim xml = TryCast(Clipboard.GetData("XPBSelection"), String)
        If String.IsNullOrEmpty(xml) Then Exit Sub
        Dim objs = DrawingSerializer.ImportObjectsFromXML(xml)
        If objs Is Nothing OrElse objs.Count = 0 Then Exit Sub

        mSuccessivePasteCount += 1
        Dim offset As Double = mSuccessivePasteCount * PASTE_OFFSET
        _Selection.Clear()
        For Each dObj In objs
            If TypeOf dObj Is Line Then
                Dim lin = CType(dObj, Line)
                lin.X1 += offset
                lin.Y1 += offset
                lin.X2 += offset
                lin.Y2 += offset
            Else
                dObj.Location.X += offset
                dObj.Location.Y += offset
            End If
            AddDrawingObject_Executed(New Tuple(Of DrawingObject, Boolean)(dObj, False))
            _Selection.Add(dObj)
        Next
        SaveStateAndMarkDirty(Nothing, "", If(objs.Count = 1, objs(0).Name & " pasted", "Multiple objects pasted"))
    End Sub

    Private Sub SelectAll_Executed()
        _Selection.SelectAll()
        RaisePropertyChanged("Selection")
        UpdateCommands()
    End Sub

    Private Sub ClearSelection_Executed()
        _Selection.Clear()
        RaisePropertyChanged("Selection")
        UpdateCommands()
    End Sub

    Private Sub MoveSelectionByOffset_Executed(offset As Point)
        ApplyChange("Objects moved", Sub() _Selection.MoveLocationByOffset(offset))
    End Sub

    ''' <summary>
    ''' Adds the object on top of the active layer of the side shown, named after its type when
    ''' it has no name or one already taken. True selects it alone, False leaves it unselected.
    ''' Callers record the undo entry themselves ("... added", "Duplicate transform applied");
    ''' from here on the object's own changes are recorded like those of any other object.
    ''' </summary>
    Private Sub AddDrawingObject_Executed(p As Tuple(Of DrawingObject, Boolean))
        Dim dObj As DrawingObject = p.Item1
        If String.IsNullOrEmpty(dObj.Name) OrElse
            _Layers.Any(Function(l) l.Children.Any(Function(o) o IsNot dObj AndAlso o.Name = dObj.Name)) Then
            dObj.Name = GenerateDrawingObjectName(dObj.Type)
        End If
        ' A copy of a selected object comes in selected.
        If Not p.Item2 Then dObj.IsSelected = False
        Dim targetLayer As Layer = If(_IsFront, ActiveLayer, ActiveLayerBack)
        targetLayer.AddDrawingObject(dObj)
        AddHandler dObj.PropertyChanged, Sub(sender, e) SaveStateOnObjectPropertyChange(dObj, e.PropertyName)
        WatchSelection(dObj)
        If p.Item2 Then _Selection.SelectItem(dObj)
        RaiseChildrenChanged()
    End Sub

    ''' <summary>
    ''' Keeps Selection and the commands current as the object is selected or deselected, as
    ''' MainWindowVM does for the objects of an opened drawing.
    ''' </summary>
    Private Sub WatchSelection(dObj As DrawingObject)
        AddHandler dObj.PropertyChanged,
            Sub(sender, e)
                If e.PropertyName = "IsSelected" Then
                    RaisePropertyChanged("Selection")
                    UpdateCommands()
                End If
            End Sub
    End Sub

    Private Function GenerateDrawingObjectName(typeName As String) As String
        Dim number As Integer = 0
        mLastGeneratedDrawingObjectNumbers.TryGetValue(typeName, number)
        Dim name As String
        Do
            number += 1
            name = typeName & number.ToString
        Loop While _Layers.Any(Function(l) l.Children.Any(Function(o) o.Name = name))
        mLastGeneratedDrawingObjectNumbers(typeName) = number
        Return name
    End Function

    ''' <summary>
    ''' Empties every layer of the side shown.
    ''' </summary>
    Private Sub ClearDrawingObjects_Executed()
        _Selection.Clear()
        ApplyChange("All objects cleared",
                    Sub()
                        For Each l In FaceupLayers
                            l.ClearDrawingObjects()
                        Next
                    End Sub)
        RaiseChildrenChanged()
    End Sub

    Private Sub RaiseChildrenChanged()
        RaisePropertyChanged("FaceupChildren")
        RaisePropertyChanged("FrontChildren")
        RaisePropertyChanged("BackChildren")
        RaisePropertyChanged("FrontLayers")
        RaisePropertyChanged("BackLayers")
        UpdateCommands()
    End Sub

    ''' <summary>
    ''' Runs a change with snapshots held back, then records it as one undo entry. The selection
    ''' announces every property again, as the change may have moved or resized its objects.
    ''' </summary>
    Private Sub ApplyChange(description As String, change As Action)
        Dim wasDisabled As Boolean = SaveStateDisabled
        SaveStateDisabled = True
        Try
            change()
        Finally
            SaveStateDisabled = wasDisabled
        End Try
        SaveStateAndMarkDirty(Nothing, "", description)
        _Selection.RaisePropertyChanged(String.Empty)
    End Sub

#End Region

#Region " Photos "

    Private Sub ImportPhotos_Executed()
        Dim files As String() = ViewModelLocator.DlgService.ShowOpenMulti(FileFilterType.AllSupportedPictures, "", "Import Photos")
        If files Is Nothing OrElse files.Length = 0 Then Exit Sub
        For Each f In files
            If Not OrphanPhotos.Any(Function(p) p.Path = f) Then OrphanPhotos.Add(New PhotoItem(f))
        Next
        RaisePropertyChanged("OrphanPhotos")
        SaveStateAndMarkDirty(Nothing, "", "Photos imported")
        CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub RemoveSelectedPhotos_Executed()
        OrphanPhotos.Remove(SelectedPhoto)
        SelectedPhoto = Nothing
        RaisePropertyChanged("OrphanPhotos")
        SaveStateAndMarkDirty(Nothing, "", "Photo removed")
        CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Gives each row selected for printing the unmatched photos whose file name holds the row's
    ''' values in the name columns (Field1SelectedIndex and Field2SelectedIndex, 1-based into
    ''' the data source's column names, 0 for none). For example, with FirstName and LastName
    ''' chosen, "Smith_John.jpg" goes to the row John, Smith. A matched photo leaves OrphanPhotos.
    ''' </summary>
    Private Sub CreatePhotoMappingsForSelectedRows_Executed()
        Dim columnNames As String() = DataSource.ColumnNames
        If columnNames Is Nothing Then Exit Sub
        Dim fields As New List(Of String)
        For Each idx In {Field1SelectedIndex, Field2SelectedIndex}
            If idx > 0 AndAlso idx <= columnNames.Length AndAlso DataSource.Table.Columns.Contains(columnNames(idx - 1)) Then
                fields.Add(columnNames(idx - 1))
            End If
        Next
        If fields.Count = 0 Then Exit Sub

        Dim mapped As Integer = 0
        For Each row In DataSource.Table.SelectedRows.ToList
            Dim values = (From f In fields Select row(f).ToString.Trim).ToList
            If values.All(Function(v) v = "") Then Continue For
            Dim matches = (From p In OrphanPhotos
                           Let fileName = Path.GetFileNameWithoutExtension(p.Path)
                           Where values.All(Function(v) v = "" OrElse fileName.IndexOf(v, StringComparison.OrdinalIgnoreCase) >= 0)
                           Select p).ToList
            For Each p In matches
                MatchedPhotos.AddPhotoItem(row, p, -1)
                OrphanPhotos.Remove(p)
                mapped += 1
            Next
        Next
        RaisePropertyChanged("MatchedPhotos")
        RaisePropertyChanged("OrphanPhotos")
        If mapped > 0 Then SaveStateAndMarkDirty(Nothing, "", "Photos mapped to data rows")
        ViewModelLocator.Main.NotifyStatusUpdate(mapped.ToString & " photos mapped to data rows", 0, StatusIcon.Message)
        CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Returns every matched photo to the unmatched list and clears the row mappings.
    ''' </summary>
    Private Sub ResetAllMappings_Executed()
        For Each entry In MatchedPhotosSerialized
            ' Entry 0 is the row; the others are its photo slots.
            For Each photoPath In entry.Skip(1)
                If Not String.IsNullOrEmpty(photoPath) AndAlso Not OrphanPhotos.Any(Function(o) o.Path = photoPath) Then OrphanPhotos.Add(New PhotoItem(photoPath))
            Next
        Next
        MatchedPhotosSerialized = Nothing
        RaisePropertyChanged("OrphanPhotos")
        SaveStateAndMarkDirty(Nothing, "", "Photo mappings reset")
        CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
    End Sub

#End Region

#Region " Arranging "

    ''' <summary>
    ''' Lines are placed by their end points and report no usable Location or Size, so the
    ''' arranging commands work on the other selected objects.
    ''' </summary>
    Private ReadOnly Property ArrangeableSelection As IEnumerable(Of DrawingObject)
        Get
            Return Selection.CurrentSelection.Where(Function(dObj) TypeOf dObj Is RectangularObject)
        End Get
    End Property

    ''' <summary>
    ''' The selected objects in the units that move together: the members of one group form one
    ''' unit, any other object a unit of its own.
    ''' </summary>
    Private Function GetArrangeUnits() As List(Of List(Of DrawingObject))
        Dim units As New List(Of List(Of DrawingObject))
        For Each dObj In ArrangeableSelection
            Dim unit = units.FirstOrDefault(Function(u) BelongToSameGroup(u(0), dObj))
            If unit Is Nothing Then
                units.Add(New List(Of DrawingObject) From {dObj})
            Else
                unit.Add(dObj)
            End If
        Next
        Return units
    End Function

    Private Shared Sub MoveObjects(items As IEnumerable(Of DrawingObject), dx As Double, dy As Double)
        For Each dObj In items
            dObj.Location.X += dx
            dObj.Location.Y += dy
            dObj.RaisePropertyChanged("Location")
        Next
    End Sub

    Private Sub AlignToSelection(description As String, fx As Double?, fy As Double?)
        AlignUnits(description, GetBoundingRectangle(ArrangeableSelection), fx, fy)
    End Sub

    ''' <summary>
    ''' Moves each unit so that the point at fraction fx of its width (fy of its height) meets the
    ''' same point of the target: 0 aligns left or top edges, 0.5 centres, 1 right or bottom
    ''' edges. Nothing leaves that axis alone.
    ''' </summary>
    Private Sub AlignUnits(description As String, target As Rect, fx As Double?, fy As Double?)
        ApplyChange(description,
                    Sub()
                        For Each unit In GetArrangeUnits()
                            Dim r = GetBoundingRectangle(unit)
                            Dim dx As Double = If(fx.HasValue, target.Left + fx.Value * target.Width - (r.Left + fx.Value * r.Width), 0)
                            Dim dy As Double = If(fy.HasValue, target.Top + fy.Value * target.Height - (r.Top + fy.Value * r.Height), 0)
                            MoveObjects(unit, dx, dy)
                        Next
                    End Sub)
    End Sub

    ''' <summary>
    ''' Leaves the first and last units (by left or top edge) where they are and spaces the
    ''' others so that all gaps between neighbours are equal.
    ''' </summary>
    Private Sub Distribute(horizontal As Boolean)
        ApplyChange(If(horizontal, "Objects distributed horizontally", "Objects distributed vertically"),
                    Sub()
                        Dim units = (From u In GetArrangeUnits()
                                     Let r = GetBoundingRectangle(u)
                                     Order By If(horizontal, r.Left, r.Top)
                                     Select Items = u, Bounds = r).ToList
                        Dim first As Rect = units.First.Bounds
                        Dim last As Rect = units.Last.Bounds
                        Dim span As Double = If(horizontal, last.Right - first.Left, last.Bottom - first.Top)
                        Dim gap As Double = (span - units.Sum(Function(u) If(horizontal, u.Bounds.Width, u.Bounds.Height))) / (units.Count - 1)
                        Dim position As Double = If(horizontal, first.Left, first.Top)
                        For Each u In units
                            If horizontal Then
                                MoveObjects(u.Items, position - u.Bounds.Left, 0)
                                position += u.Bounds.Width + gap
                            Else
                                MoveObjects(u.Items, 0, position - u.Bounds.Top)
                                position += u.Bounds.Height + gap
                            End If
                        Next
                    End Sub)
    End Sub

    Private Function CanMakeSameSize() As Boolean
        Return TypeOf Selection.FirstSelectedObject Is RectangularObject AndAlso ArrangeableSelection.Count >= 2
    End Function

    ''' <summary>
    ''' Gives every selected object the width and/or height of the first selected one.
    ''' </summary>
    Private Sub MakeSameSize(width As Boolean, height As Boolean)
        Dim first As DrawingObject = Selection.FirstSelectedObject
        ApplyChange("Objects resized",
                    Sub()
                        If width Then _Selection.Width = first.Size.Width
                        If height Then _Selection.Height = first.Size.Height
                    End Sub)
    End Sub

    ''' <summary>
    ''' Centres the bounding box of the selection in the drawing, keeping the objects' places
    ''' relative to one another.
    ''' </summary>
    Private Sub CenterInPage(horizontal As Boolean)
        ApplyChange("Objects centered in page",
                    Sub()
                        Dim items = ArrangeableSelection.ToList
                        Dim r = GetBoundingRectangle(items)
                        If horizontal Then
                            MoveObjects(items, (Size.Width - r.Width) / 2 - r.Left, 0)
                        Else
                            MoveObjects(items, 0, (Size.Height - r.Height) / 2 - r.Top)
                        End If
                    End Sub)
    End Sub

    ''' <summary>
    ''' Makes each selected object span the drawing's whole width or height.
    ''' </summary>
    Private Sub StretchToPage(horizontal As Boolean)
        ApplyChange("Objects stretched",
                    Sub()
                        If horizontal Then
                            _Selection.LocationX = 0
                            _Selection.Width = Size.Width
                        Else
                            _Selection.LocationY = 0
                            _Selection.Height = Size.Height
                        End If
                    End Sub)
    End Sub

    ''' <summary>
    ''' Puts each unit against the given edge of the drawing.
    ''' </summary>
    Private Sub Dock_Executed(side As DockSide)
        Dim page As New Rect(0, 0, Size.Width, Size.Height)
        Select Case side
            Case DockSide.Left
                AlignUnits("Objects docked left", page, 0, Nothing)
            Case DockSide.Top
                AlignUnits("Objects docked top", page, Nothing, 0)
            Case DockSide.Right
                AlignUnits("Objects docked right", page, 1, Nothing)
            Case DockSide.Bottom
                AlignUnits("Objects docked bottom", page, Nothing, 1)
        End Select
    End Sub

    Private Sub BringToFront_Executed()
        ApplyChange("Brought to front",
                    Sub()
                        For Each dObj In Selection.CurrentSelection.OrderBy(Function(o) o.ZOrder).ToList
                            Dim l = GetLayer(dObj)
                            If l IsNot Nothing Then dObj.ZOrder = CShort(l.Children.Max(Function(o) o.ZOrder) + 1)
                        Next
                        UpdateZIndex()
                    End Sub)
    End Sub

    Private Sub SendToBack_Executed()
        ApplyChange("Sent to back",
                    Sub()
                        For Each dObj In Selection.CurrentSelection.OrderByDescending(Function(o) o.ZOrder).ToList
                            Dim l = GetLayer(dObj)
                            If l IsNot Nothing Then dObj.ZOrder = CShort(l.Children.Min(Function(o) o.ZOrder) - 1)
                        Next
                        UpdateZIndex()
                    End Sub)
    End Sub

    Private Sub BringForward_Executed()
        ApplyChange("Brought forward", Sub() StepZOrder(True))
    End Sub

    Private Sub SendBackward_Executed()
        ApplyChange("Sent backward", Sub() StepZOrder(False))
    End Sub

    ''' <summary>
    ''' Swaps each selected object with the nearest unselected object above (or below) it in its
    ''' layer.
    ''' </summary>
    Private Sub StepZOrder(forward As Boolean)
        UpdateZIndex()
        Dim ordered = If(forward, Selection.CurrentSelection.OrderByDescending(Function(o) o.ZOrder), Selection.CurrentSelection.OrderBy(Function(o) o.ZOrder)).ToList
        For Each dObj In ordered
            Dim l = GetLayer(dObj)
            If l Is Nothing Then Continue For
            Dim z As Short = dObj.ZOrder
            Dim other = If(forward,
                           l.Children.Where(Function(o) Not o.IsSelected AndAlso o.ZOrder > z).OrderBy(Function(o) o.ZOrder).FirstOrDefault,
                           l.Children.Where(Function(o) Not o.IsSelected AndAlso o.ZOrder < z).OrderByDescending(Function(o) o.ZOrder).FirstOrDefault)
            If other IsNot Nothing Then
                dObj.ZOrder = other.ZOrder
                other.ZOrder = z
            End If
        Next
        UpdateZIndex()
    End Sub

#End Region

#Region " Layers and view "

    ''' <summary>
    ''' The Boolean picks the side: True adds a front layer, False a back one. The new layer goes
    ''' on top of its side and becomes the active one of that side.
    ''' </summary>
    Private Sub AddLayer_Executed(isFront As Boolean)
        Dim sideLayers = _Layers.Where(Function(x) x.IsFront = isFront).ToList
        Dim name As String
        Do
            mLastGeneratedLayerNumber += 1
            name = "Layer " & mLastGeneratedLayerNumber.ToString
        Loop While _Layers.Any(Function(x) x.Name = name)
        Dim l As New Layer With {.Name = name, .IsFront = isFront,
                                 .ZOrder = If(sideLayers.Count > 0, CShort(sideLayers.Max(Function(x) x.ZOrder) + 1), 0S)}
        ApplyChange(name & " added",
                    Sub()
                        _Layers.Add(l)
                        Layers = _Layers
                        If isFront Then ActiveLayer = l Else ActiveLayerBack = l
                    End Sub)
        ' Selecting a layer of the other side would turn the drawing over.
        If isFront = _IsFront Then SelectedLayer = l
    End Sub

    ''' <summary>
    ''' Removes the layer with its objects. Each side keeps at least one layer; the topmost
    ''' remaining layer of the side takes over when the active one goes.
    ''' </summary>
    Private Sub DeleteLayer_Executed(l As Layer)
        l = If(l, SelectedLayer)
        _Selection.Clear()
        ApplyChange(l.Name & " deleted",
                    Sub()
                        _Layers.Remove(l)
                        If l Is _activeLayer Then ActiveLayer = FrontLayers.FirstOrDefault
                        If l Is _activeLayerBack Then ActiveLayerBack = BackLayers.FirstOrDefault
                        If l Is _SelectedLayer Then SelectedLayer = If(l.IsFront, ActiveLayer, ActiveLayerBack)
                        Layers = _Layers
                    End Sub)
        RaiseChildrenChanged()
    End Sub

    ''' <summary>
    ''' The layer on the same side just above (or below) the given one, or Nothing.
    ''' </summary>
    Private Function GetNeighbourLayer(l As Layer, above As Boolean) As Layer
        If l Is Nothing OrElse _Layers Is Nothing Then Return Nothing
        If above Then
            Return _Layers.Where(Function(x) x.IsFront = l.IsFront AndAlso x.ZOrder > l.ZOrder).OrderBy(Function(x) x.ZOrder).FirstOrDefault
        End If
        Return _Layers.Where(Function(x) x.IsFront = l.IsFront AndAlso x.ZOrder < l.ZOrder).OrderByDescending(Function(x) x.ZOrder).FirstOrDefault
    End Function

    Private Sub BringLayerForward_Executed(l As Layer)
        SwapLayerZOrder(If(l, SelectedLayer), True)
    End Sub

    Private Sub SendLayerBackward_Executed(l As Layer)
        SwapLayerZOrder(If(l, SelectedLayer), False)
    End Sub

    Private Sub SwapLayerZOrder(l As Layer, above As Boolean)
        Dim other = GetNeighbourLayer(l, above)
        If other Is Nothing Then Exit Sub
        ApplyChange(If(above, l.Name & " brought forward", l.Name & " sent backward"),
                    Sub()
                        Dim z As Short = l.ZOrder
                        l.ZOrder = other.ZOrder
                        other.ZOrder = z
                        Layers = _Layers
                    End Sub)
        BringLayerForwardCommand.RaiseCanExecuteChanged()
        SendLayerBackwardCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' New objects go to the active layer of the side shown.
    ''' </summary>
    Private Sub MakeLayerActive_Executed(l As Layer)
        l = If(l, SelectedLayer)
        If l.IsFront Then
            ActiveLayer = l
        Else
            ActiveLayerBack = l
        End If
        SelectedLayer = l
    End Sub

    Private Sub SetZoom_Executed(value As Double)
        Zoom = value
    End Sub

#End Region

End Class
