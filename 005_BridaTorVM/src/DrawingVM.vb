' Holds the state of one card drawing: its front and back layers, page and print settings, data
' source, photo mappings and guides, plus an undo history built from whole-drawing snapshots.
' Loading goes through Open or Parse, which read the XML with DrawingSerializer, then through
' InitializeDVM, which binds the data source, pulls its data and resets the undo stack to a single
' base entry. Changes from the drawing, its print settings and its objects all reach
' SaveStateAndMarkDirty. Each recorded change serializes the whole drawing, zips it and pushes it
' as a Memento, and SetMemento reads such a snapshot back into this same instance.
' mSaveStateDisabled and _InSetMemento stop loading and restoring from recording entries of their
' own.
Imports System.Drawing.Printing
Imports System.Runtime.Serialization
Imports System.Windows.Media.Effects
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Threading
Imports CsvHelper
Imports GalaSoft.MvvmLight.Command
Imports BridaTor.Common
Imports System.Windows.Media
Imports DynamicExpresso
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media.Imaging
Imports GalaSoft.MvvmLight.Messaging

Partial Public Class DrawingVM
    Inherits PaneVM
    Implements IDisposable

    ' private stuff
    Private mLastGeneratedLayerNumber As Integer
    Private mLastGeneratedDrawingObjectNumbers As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Backs TempPath. InitializeDVM sets it to the folder Open extracted into, and to an empty
    ''' string for drawings that come from Parse or from the first-format converter.
    ''' </summary>
    Private mTempPath As String
    ''' <summary>
    ''' CopyCurrentSelection sets this back to 0, so every new copy starts its own count of pastes.
    ''' </summary>
    Private mSuccessivePasteCount As Integer
    Private bRaiseExceptionOnError As Boolean

    ' exposed stuff
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AddLayerCommand As RelayCommand(Of Boolean)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DeleteLayerCommand As RelayCommand(Of Layer)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property BringLayerForwardCommand As RelayCommand(Of Layer)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SendLayerBackwardCommand As RelayCommand(Of Layer)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property MakeLayerActiveCommand As RelayCommand(Of Layer)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SetZoomCommand As RelayCommand(Of Double)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AddDrawingObjectCommand As RelayCommand(Of Tuple(Of DrawingObject, Boolean))

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ClearDrawingObjectsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SaveCommand As RelayCommand(Of Boolean)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SaveAsCommand As RelayCommand(Of Boolean)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CloseCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ExportToBitmapCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CutCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CopyCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PasteCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DeleteCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property UndoCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property RedoCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property BringForwardCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property BringToFrontCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SendBackwardCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SendToBackCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignTopCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignVerticalCentersCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignBottomCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignLeftCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignHorizontalCentersCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AlignRightCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DistributeHorizontalCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DistributeVerticalCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property MakeSameWidthsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property MakeSameHeightsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property MakeSameWidthsAndHeightsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CenterInPageHorizontallyCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CenterInPageVerticallyCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property StretchHorizontallyCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property StretchVerticallyCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DockCommand As RelayCommand(Of DockSide)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property MoveSelectionByOffsetCommand As RelayCommand(Of Point)

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SelectAllCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ClearSelectionCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ImportPhotosCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property RemoveSelectedPhotosCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CreatePhotoMappingsForSelectedRowsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ResetAllMappingsCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PrintCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PrintPreviewCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PrintBatchCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PrintPreviewBatchCommand As RelayCommand

    <XmlIgnore>
    <IgnoreDataMember>
    Public Property PrintBatchWithConfigCommand As RelayCommand(Of PageSettings)

    ''' <summary>
    ''' The MatchedPhotosSerialized setter replaces this object rather than clearing it. Read it
    ''' through MatchedPhotos, which also joins any pending mappings first.
    ''' </summary>
    Protected _MatchedPhotos As DataRowPhotos
    Protected _OrphanPhotos As System.Collections.ObjectModel.ObservableCollection(Of PhotoItem)
    Private _Field1SelectedIndex As Integer
    Private _Field2SelectedIndex As Integer

    Private _Selection As Selection
    Private _Size As SizeClass
    Private _FrameSize As SizeClass
    Private _MousePosition As Point
    Private _PrintSettings As PrintSettings
    Private _DataSource As DataSource
    Private _Zoom As Double
    Private _FrontSideOpacity As Double
    Private _SnapToGrid As Boolean
    Private _DefaultFontFamily As FontFamily
    Private _DefaultFontSize As Double
    Private _ID As Guid
    Private _Layers As List(Of Layer)
    Private _isNew As Boolean
    Private _isDirty As Boolean
    Private _CloseContainsCancel As Boolean
    Private _fullPath As String
    ''' <summary>
    ''' _IsFront decides which side FaceupChildren, FaceupLayers and FacedownLayers refer to, and
    ''' which active layer becomes SelectedLayer when the side changes.
    ''' </summary>
    Private _IsFront As Boolean
    ''' <summary>
    ''' _activeLayer is the front side's active layer and _activeLayerBack is the back side's. The
    ''' IsFront setter copies one of them into _SelectedLayer when the drawing flips.
    ''' </summary>
    Private _activeLayer As Layer
    Private _activeLayerBack As Layer
    Private _SelectedLayer As Layer
    Private _HGuides As System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
    Private _VGuides As System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
    Private _SnapToGuides As Boolean
    Private _LivePrintExpressionBindings As Dictionary(Of String, String)
    ''' <summary>
    ''' Each entry is a zipped XML snapshot of the whole drawing. The bottom entry is the base that
    ''' SaveInitialState pushes.
    ''' </summary>
    Private mUndoStack As UndoRedoObservableCollection(Of DrawingVM.Memento)
    ''' <summary>
    ''' The IsFront setter sets this when it sends the Flipping message.
    ''' </summary>
    Private mFlipAnimationStarted As Boolean
    ''' <summary>
    ''' While this is True, SaveStateAndMarkDirty records nothing and the IsFront setter sends no
    ''' flip message. The constructor and every load path keep it True while they set the drawing
    ''' up.
    ''' </summary>
    Private mSaveStateDisabled As Boolean
    ''' <summary>
    ''' True only while SetMemento runs. Setters called during a restore then record no undo
    ''' entries, and the drawing and print-settings change handlers return at once.
    ''' </summary>
    Private _InSetMemento As Boolean
    Private disposedValue As Boolean
    ''' <summary>
    ''' Photo mappings read from a saved drawing, held until the data source has the columns
    ''' their rows are read back into. Each entry is the row as XML, then the photo paths by slot.
    ''' </summary>
    Private _PendingMatchedPhotos As New List(Of String())

    ''' <summary>
    ''' A blank drawing: one front and one back layer, the front active, a card-sized page, an
    ''' empty data source and the undo stack with its base entry.
    ''' </summary>
    Public Sub New()
        ' Recording stays off while the fields are filled. It is turned back on just before the
        ' base undo entry is pushed.
        mSaveStateDisabled = True
        _ID = Guid.NewGuid()
        mLastGeneratedDrawingObjectNumbers = New Dictionary(Of String, Integer)
        _Zoom = 1
        _FrontSideOpacity = 1
        _DefaultFontFamily = New FontFamily("Arial")
        _DefaultFontSize = 12
        _isNew = True
        _IsFront = True
        _CloseContainsCancel = True

        ' The front layer becomes the front's active layer and the selected layer, and the back
        ' layer becomes the back's active layer. mLastGeneratedLayerNumber = 2 matches the two
        ' default layer names.
        Dim front As New Layer With {.Name = "Layer 1", .IsFront = True}
        Dim back As New Layer With {.Name = "Layer 2", .IsFront = False}
        mLastGeneratedLayerNumber = 2
        _Layers = New List(Of Layer) From {front, back}
        _activeLayer = front
        _activeLayerBack = back
        _SelectedLayer = front

        ' Selection and DataSource each get a back-reference to this drawing.
        _Selection = New Selection With {.Drawing = Me}
        ' The ID-1 card, 85.60 x 53.98 mm, which is also the default page of PrintSettings.
        _Size = New SizeClass(323.52755, 204.01889)
        ' At 96 device-independent units per inch, 85.60 / 25.4 × 96 ≈ 323.53 and 53.98 / 25.4 ×
        ' 96 ≈ 204.02. The print settings share this same SizeClass instance. They are written to
        ' the field directly, so the handler the PrintSettings setter would attach is not attached
        ' here.
        _PrintSettings = New PrintSettings With {.DrawingSize = _Size}
        _DataSource = New DataSource With {.Drawing = Me}
        _MatchedPhotos = New DataRowPhotos
        _OrphanPhotos = New System.Collections.ObjectModel.ObservableCollection(Of PhotoItem)
        _HGuides = New System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
        _VGuides = New System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
        _LivePrintExpressionBindings = New Dictionary(Of String, String)
        mUndoStack = New UndoRedoObservableCollection(Of Memento)

        ' The IsDirty and Field1/Field2 setters call commands directly, so the commands have to
        ' exist before those setters are used.
        InitializeCommands()
        mSaveStateDisabled = False
        ' SaveInitialState pushes the "Drawing created" base entry without checking
        ' mSaveStateDisabled. It therefore runs the same way here and in InitializeDVM.
        SaveInitialState()
    End Sub

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property Selection As Selection
        Get
            Return _Selection
        End Get
    End Property

    ''' <summary>
    ''' The card size in device-independent units. PrintSettings lays the cards out by it.
    ''' </summary>
    Public Property Size As SizeClass
        Get
            Return _Size
        End Get
        Set(value As SizeClass)
            ' The comparison is by reference. Changing Width or Height on the current SizeClass
            ' raises nothing here and records no undo entry through this setter.
            If _Size IsNot value Then
                _Size = value
                ' Keeps PrintSettings.DrawingSize pointing at the same instance as Size.
                If _PrintSettings IsNot Nothing Then _PrintSettings.DrawingSize = value
                RaisePropertyChanged("Size")
            End If
        End Set
    End Property

    Public Property PrintSettings As PrintSettings
        Get
            Return _PrintSettings
        End Get
        Set(value As PrintSettings)
            If _PrintSettings IsNot value Then
                ' Both the undo handler and the size link are removed from the old settings, so
                ' later changes to a replaced PrintSettings record nothing for this drawing.
                If _PrintSettings IsNot Nothing Then
                    RemoveHandler _PrintSettings.PropertyChanged, AddressOf PrintSettings_PropertyChanged
                    _PrintSettings.DrawingSize = Nothing
                End If
                _PrintSettings = value
                If _PrintSettings IsNot Nothing Then
                    ' The new settings get this drawing's size and the undo handler. SetMemento
                    ' assigns through here, so a restored snapshot's settings are wired the same
                    ' way.
                    _PrintSettings.DrawingSize = _Size
                    AddHandler _PrintSettings.PropertyChanged, AddressOf PrintSettings_PropertyChanged
                End If
                RaisePropertyChanged("PrintSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The data source belongs to this drawing once assigned.
    ''' </summary>
    Public Property DataSource As DataSource
        Get
            Return _DataSource
        End Get
        Set(value As DataSource)
            If _DataSource IsNot value Then
                _DataSource = value
                ' Assigning a source sets its back-reference to this drawing. This setter does not
                ' clear the Drawing of the source it replaces.
                If _DataSource IsNot Nothing Then _DataSource.Drawing = Me
                RaisePropertyChanged("DataSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The objects of the front side, bottom layer first and by ZOrder within a layer.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FrontChildren As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        Get
            ' The list is built anew on every read, so it is a snapshot. Bindings read it again
            ' only when "FrontChildren" is raised.
            Return ChildrenOf(_Layers.Where(Function(l) l.IsFront))
        End Get
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property BackChildren As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        Get
            Return ChildrenOf(_Layers.Where(Function(l) Not l.IsFront))
        End Get
    End Property

    ''' <summary>
    ''' The objects of the side shown now.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FaceupChildren As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        Get
            ' The side comes from _IsFront, so after a flip this returns the other side's objects
            ' once "FaceupChildren" is raised.
            Return If(_IsFront, FrontChildren, BackChildren)
        End Get
    End Property

    Private Shared Function ChildrenOf(layers As IEnumerable(Of Layer)) As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        ' The second Order By sorts the whole flattened list by each object's own ZOrder. LINQ's
        ' stable sort keeps layer order only among equal ZOrders. Take layer A (ZOrder 0) with
        ' objects at 0 and 1, and layer B (ZOrder 1) with one object at 0: the result is A's 0,
        ' then B's 0, then A's 1.
        Return (From l In layers Order By l.ZOrder From c In l.Children Order By c.ZOrder Select c).ToList().AsReadOnly()
    End Function

    ''' <summary>
    ''' 1-based indexes into the data source's columns of the two columns that name a row in the
    ''' photos pane; 0 is none.
    ''' </summary>
    Public Property Field1SelectedIndex As Integer
        Get
            Return _Field1SelectedIndex
        End Get
        Set(value As Integer)
            ' [Set] returns True only when the value actually changed, and only then is the
            ' mapping command asked again whether it can run.
            If [Set](Of Integer)(_Field1SelectedIndex, value, propertyName:="Field1SelectedIndex") Then CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Field2SelectedIndex As Integer
        Get
            Return _Field2SelectedIndex
        End Get
        Set(value As Integer)
            If [Set](Of Integer)(_Field2SelectedIndex, value, propertyName:="Field2SelectedIndex") Then CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property FrontSideOpacity As Double
        Get
            Return _FrontSideOpacity
        End Get
        Set(value As Double)
            [Set](Of Double)(_FrontSideOpacity, value, propertyName:="FrontSideOpacity")
        End Set
    End Property

    Public Property SnapToGrid As Boolean
        Get
            Return _SnapToGrid
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_SnapToGrid, value, propertyName:="SnapToGrid")
        End Set
    End Property

    ''' <summary>
    ''' The font new labels start with. It is stored as DefaultFontFamilyAsString.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public Property DefaultFontFamily As FontFamily
        Get
            Return _DefaultFontFamily
        End Get
        Set(value As FontFamily)
            If _DefaultFontFamily IsNot value Then
                _DefaultFontFamily = value
                RaisePropertyChanged("DefaultFontFamily")
                RaisePropertyChanged("DefaultFontFamilyAsString")
            End If
        End Set
    End Property

    Public Property DefaultFontFamilyAsString As String
        Get
            ' Source is the name the FontFamily was built from. The getter returns Nothing when no
            ' default font is set.
            Return _DefaultFontFamily?.Source
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning "" when there is
            ' no font does nothing. Any other new name builds a FontFamily and goes through
            ' DefaultFontFamily, which raises both notifications.
            If value <> DefaultFontFamilyAsString Then DefaultFontFamily = If(String.IsNullOrEmpty(value), Nothing, New FontFamily(value))
        End Set
    End Property

    Public Property DefaultFontSize As Double
        Get
            Return _DefaultFontSize
        End Get
        Set(value As Double)
            [Set](Of Double)(_DefaultFontSize, value, propertyName:="DefaultFontSize")
        End Set
    End Property

    ''' <summary>
    ''' The scale the drawing is shown at; 1 is 100%.
    ''' </summary>
    Public Property Zoom As Double
        Get
            Return _Zoom
        End Get
        Set(value As Double)
            ' Zoom is not among the names SaveStateOnDrawingPropertyChange records, so zooming
            ' makes no undo entry through that method.
            [Set](Of Double)(_Zoom, value, propertyName:="Zoom")
        End Set
    End Property

    ''' <summary>
    ''' The pointer position over the drawing, in device-independent units.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public Property MousePosition As Point
        Get
            Return _MousePosition
        End Get
        Set(value As Point)
            [Set](Of Point)(_MousePosition, value, propertyName:="MousePosition")
        End Set
    End Property

    ''' <summary>
    ''' The photos mapped to data rows. Mappings read from a file join it once the data source
    ''' has loaded its columns.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property MatchedPhotos As DataRowPhotos
        Get
            ' Joining waits for a table with columns because ImportRowFromXMLString rebuilds each
            ' row against that table. Until then this getter returns only the mappings joined so
            ' far.
            If _PendingMatchedPhotos.Count > 0 AndAlso _DataSource?.Table IsNot Nothing AndAlso _DataSource.Table.Columns.Count > 0 Then
                For Each entry In _PendingMatchedPhotos
                    Dim row As DataRow = General.ImportRowFromXMLString(_DataSource.Table, entry(0))
                    ' Index 0 holds the row, so entry index i goes to slot i - 1. For {row,
                    ' "a.jpg", "", "b.jpg"}, slot 0 gets a.jpg, slot 1 stays empty and slot 2 gets
                    ' b.jpg.
                    For i As Integer = 1 To entry.Length - 1
                        If Not String.IsNullOrEmpty(entry(i)) Then _MatchedPhotos.AddPhotoItem(row, New PhotoItem(entry(i)), i - 1)
                    Next
                Next
                ' Cleared so that the join happens only once. Later reads return _MatchedPhotos
                ' directly.
                _PendingMatchedPhotos.Clear()
            End If
            Return _MatchedPhotos
        End Get
    End Property

    ''' <summary>
    ''' MatchedPhotos in a storable form: per row with photos, the row as XML and then the photo
    ''' paths by slot (Nothing for an empty slot). Only rows of the loaded data count, besides
    ''' mappings not yet joined.
    ''' </summary>
    Public Property MatchedPhotosSerialized As List(Of String())
        Get
            Dim result As New List(Of String())
            ' Reading MatchedPhotos first joins the pending entries when the table is ready. That
            ' empties _PendingMatchedPhotos, so those entries are not written twice below.
            Dim photos = MatchedPhotos
            If _DataSource?.Table IsNot Nothing Then
                For Each row As DataRow In _DataSource.Table.Rows
                    Dim paths = photos.GetPhotos(row)
                    ' Rows without photos are left out. Each array is the row's XML followed by
                    ' the paths GetPhotos returns for that row.
                    If paths.Length > 0 Then result.Add({General.ExportToXMLString(row)}.Concat(paths).ToArray())
                Next
            End If
            ' Entries still pending because there is no table or no columns yet are written back
            ' unchanged. A save made before the data loads therefore keeps them.
            result.AddRange(_PendingMatchedPhotos)
            Return result
        End Get
        Set(value As List(Of String()))
            ' Existing mappings are dropped. The new ones wait in _PendingMatchedPhotos until a
            ' MatchedPhotos read can join them, and a value of Nothing counts as an empty list.
            _MatchedPhotos = New DataRowPhotos
            _PendingMatchedPhotos = If(value, New List(Of String()))
            RaisePropertyChanged("MatchedPhotos")
        End Set
    End Property

    ''' <summary>
    ''' Photos not mapped to any data row.
    ''' </summary>
    Public Property OrphanPhotos As System.Collections.ObjectModel.ObservableCollection(Of PhotoItem)
        Get
            Return _OrphanPhotos
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of PhotoItem))
            [Set](Of System.Collections.ObjectModel.ObservableCollection(Of PhotoItem))(_OrphanPhotos, value, propertyName:="OrphanPhotos")
        End Set
    End Property

    ''' <summary>
    ''' The folder an opened drawing file was extracted to; empty for a drawing not read from
    ''' an archive.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public Property TempPath As String
        Get
            Return mTempPath
        End Get
        Set(value As String)
            mTempPath = value
        End Set
    End Property

    ''' <summary>
    ''' True when errors must be thrown to the caller instead of being shown to the user, as
    ''' when printing runs unattended.
    ''' </summary>
    <XmlIgnore, IgnoreDataMember>
    Public Property RaiseExceptionOnError As Boolean
        Get
            Return bRaiseExceptionOnError
        End Get
        Set(value As Boolean)
            bRaiseExceptionOnError = value
        End Set
    End Property

    ''' <summary>
    ''' The group an item belongs to: every object of the shown side with the same group root.
    ''' An item that is in no group makes a group of its own.
    ''' </summary>
    Public Function GetGroupMembers(item As IGroupable) As List(Of IGroupable)
        Dim root = GetGroupRoot(item)
        ' Every object on the shown side is walked up to its root and compared by reference.
        ' Objects on the hidden side are never returned except the item itself.
        Dim members = FaceupChildren.Where(Function(c) GetGroupRoot(c) Is root).Cast(Of IGroupable).ToList()
        ' Adds the item when it is not one of the shown side's objects, so the result always
        ' contains the item.
        If Not members.Contains(item) Then members.Add(item)
        Return members
    End Function

    ''' <summary>
    ''' Follows ParentID up while it holds another group member; the last one is the root.
    ''' </summary>
    Public Function GetGroupRoot(item As IGroupable) As IGroupable
        Dim current = item
        ' Stops at the first item whose ParentID is not an IGroupable or is the item itself. An
        ' item whose ParentID is of any other kind is therefore its own root.
        Do While TypeOf current.ParentID Is IGroupable AndAlso current.ParentID IsNot current
            current = DirectCast(current.ParentID, IGroupable)
        Loop
        Return current
    End Function

    ''' <summary>
    ''' Makes every command of the drawing ask again whether it can run.
    ''' </summary>
    Public Sub UpdateCommands()
        ' GetValue returns Object, so RaiseCanExecuteChanged is called late-bound. This works for
        ' RelayCommand and RelayCommand(Of T) alike.
        For Each p In GetType(DrawingVM).GetProperties()
            If p.Name.EndsWith("Command") Then
                Dim cmd = p.GetValue(Me)
                ' Command properties that are still Nothing, as before InitializeCommands has run,
                ' are skipped.
                If cmd IsNot Nothing Then cmd.RaiseCanExecuteChanged()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records an undo entry when a stored setting of the drawing itself changes. Nothing is
    ''' recorded while a snapshot is being restored, nor for the photo name columns, which the
    ''' photos pane picks by itself when a drawing becomes active.
    ''' </summary>
    Public Sub SaveStateOnDrawingPropertyChange(prop As String)
        If _InSetMemento Then Return
        ' Names outside this list, such as Zoom, Title, MousePosition or the photo properties,
        ' pass without an entry.
        Select Case prop
            Case "Size", "PrintSettings", "DataSource", "SnapToGrid", "SnapToGuides", "FrontSideOpacity", "DefaultFontFamily",
                 "DefaultFontSize", "HGuides", "VGuides"
                SaveStateAndMarkDirty(Me, prop, "")
        End Select
    End Sub

    ''' <summary>
    ''' Records an undo entry for each stored page setting; the values derived from them
    ''' (spacing, margins, item positions) record nothing.
    ''' </summary>
    Public Sub PrintSettings_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If _InSetMemento Then Return
        Select Case e.PropertyName
            ' These must match the PropertyChanged names PrintSettings raises. A setting left out
            ' of the list, or renamed in PrintSettings, quietly stops recording undo entries.
            Case "Rows", "Columns", "PageWidth", "PageHeight", "LeftMargin", "RightMargin", "TopMargin", "BottomMargin", "IsLandscape"
                SaveStateAndMarkDirty(Me, e.PropertyName, "")
        End Select
    End Sub

    ''' <summary>
    ''' Asks what to do with unsaved changes before the drawing closes. Returns True when it may
    ''' close: nothing unsaved, the user declined to save, or the save went through. With
    ''' CloseContainsCancel the user can also cancel, and a save that did not go through keeps the
    ''' drawing open; both return False.
    ''' </summary>
    Public Function CloseInternal() As Boolean
        ' A drawing with no unsaved changes closes without asking.
        If Not IsDirty Then Return True
        Dim question = "Save changes to " & Title & "?"
        Dim answer As Boolean?
        If CloseContainsCancel Then
            answer = ViewModelLocator.DlgService.AskTernaryQuestion(question)
        Else
            answer = ViewModelLocator.DlgService.AskBooleanQuestion(question)
        End If
        If Not answer.HasValue Then Return False
        If answer.Value Then
            ' SaveCommand runs with False. Whether the save went through is read back from IsDirty
            ' afterwards.
            SaveCommand.Execute(False)
            ' Without CloseContainsCancel (the trial's forced close) a failed save does not stop it.
            Return Not IsDirty OrElse Not CloseContainsCancel
        End If
        ' The user chose not to save, so the drawing closes with its changes unsaved.
        Return True
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Cleanup runs first. Then the messenger registrations and the print-settings
                ' handler are removed, and last the data table is disposed. disposedValue makes a
                ' second Dispose do nothing.
                Cleanup()
                GalaSoft.MvvmLight.Messaging.Messenger.Default.Unregister(Me)
                If _PrintSettings IsNot Nothing Then RemoveHandler _PrintSettings.PropertyChanged, AddressOf PrintSettings_PropertyChanged
                _DataSource?.Table?.Dispose()
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' One undo state: the whole drawing as compressed XML.
    ''' </summary>
    Public Class Memento
        Implements ICloneable

        Public Property TimeStamp As DateTime
        Public Property Description As String
        Public Property Data As Byte()

        Public Function Clone() As Object Implements ICloneable.Clone
            ' Data is copied into a new array, so changing the clone's bytes leaves the original
            ' untouched.
            Return New Memento With {.TimeStamp = TimeStamp, .Description = Description, .Data = If(Data Is Nothing, Nothing, CType(Data.Clone(), Byte()))}
        End Function
    End Class


    Public Sub New(filePath As String)
        Me.New()
        ' The default constructor has already pushed its base entry. Setting FullPath here only
        ' fills Title from the file name: card.bdz gives the title card.
        SaveStateDisabled = True
        FullPath = filePath
        SaveStateDisabled = False
    End Sub

    ''' <summary>
    ''' Template values are in inches and are scaled by inchesToUnit into the current unit before
    ''' FromUnits. The factor is 2.54 when the unit is centimetres and 1 for inches, so a template
    ''' Left of 10 becomes 25.4 or 10.
    ''' </summary>
    Public Sub InitPrintSettings(template As dsTemplates.TemplateRow)
        Dim inchesToUnit As Double
        If ViewModelLocator.Main.Unit = Unit.Centimeter Then
            inchesToUnit = 1 / 0.3937007874
        Else
            inchesToUnit = 1
        End If
        With PrintSettings
            .LeftMargin = ViewModelLocator.Main.FromUnits(template.Left * inchesToUnit)
            .RightMargin = ViewModelLocator.Main.FromUnits(template.Right * inchesToUnit)
            .TopMargin = ViewModelLocator.Main.FromUnits(template.Top * inchesToUnit)
            .BottomMargin = ViewModelLocator.Main.FromUnits(template.Bottom * inchesToUnit)
            .PageWidth = ViewModelLocator.Main.FromUnits(template.PageWidth * inchesToUnit)
            .PageHeight = ViewModelLocator.Main.FromUnits(template.PageHeight * inchesToUnit)
            .Rows = template.Rows
            .Columns = template.Columns
        End With
        'set size to one from template
        Size.Width = ViewModelLocator.Main.FromUnits(template.LabelWidth * inchesToUnit)
        Size.Height = ViewModelLocator.Main.FromUnits(template.LabelHeight * inchesToUnit)
        ' The handler is added only after the values above are written. Those changes are
        ' therefore recorded only if a handler was already attached before this call.
        AddHandler _PrintSettings.PropertyChanged, AddressOf PrintSettings_PropertyChanged
    End Sub


    Public Shared Function Parse(sXML As String, notifyProgress As Boolean, ByVal sPath As String) As DrawingVM
        Dim retVal As DrawingVM = Nothing
        ' Text containing "Size xmlns:" is not imported here, so Parse returns Nothing for it
        ' without an error. Any other text that fails to import throws.
        If Not sXML.Contains("Size xmlns:") Then
            retVal = DrawingSerializer.ImportFromXML(sXML, False)
            If retVal Is Nothing Then
                Throw New Exception("Invalid badge Data, please reupload the badge")
            End If
        End If
        If retVal IsNot Nothing Then
            ' InitializeDVM sets IsNew to False, so IsNew is set to True after it. Recording stays
            ' off while InitializeDVM sets the path and loads the data source.
            retVal.mSaveStateDisabled = True
            InitializeDVM(retVal, sPath, "", notifyProgress)
            retVal.mSaveStateDisabled = False
            retVal.IsNew = True
        End If

        Return retVal
    End Function

    Public Shared Function Open(filePath As String, notifyProgress As Boolean) As DrawingVM
        Dim drawing As DrawingVM = Nothing
        Dim xpbheader = New Char(28) {}
        Using sr = New StreamReader(filePath)
            sr.Read(xpbheader, 0, 29)
        End Using
        ' Only this exact header sends a file to XPB1Importer, and only after the user agrees.
        ' Declining leaves drawing as Nothing.
        If New String(xpbheader) = "<Drawing AppVersion=""1.0.0.0""" Then
            If ViewModelLocator.DlgService.AskBooleanQuestion(
                            "Drawing files created with previous version of " & ViewModelLocator.DlgService.ProductName &
                            " must be converted to the new format. Do you want to perform conversion now?" &
                            Environment.NewLine & Environment.NewLine &
                            "Note: This operation will not affect your old file contents in any way.") Then
                Dim importer = New XPB1Importer()
                drawing = importer.Import(filePath)
                If drawing IsNot Nothing Then
                    drawing.mSaveStateDisabled = True
                    InitializeDVM(drawing, filePath, "", notifyProgress)
                    drawing.mSaveStateDisabled = False
                    drawing.IsNew = True
                End If
            End If
        Else
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 0, StatusIcon.Message)
            Dim tmpPath As String
            ' A random name is drawn again until no folder of that name exists. The folder is then
            ' created and becomes the drawing's TempPath.
            Do
                tmpPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Loop While Directory.Exists(tmpPath)
            Directory.CreateDirectory(tmpPath)
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 10, StatusIcon.Message)
            Dim entryPath As String = filePath
            ' For .bdz and .xml, the drawing is expected under the same base name with .xml, so
            ' card.bdz looks for card.xml. Any other extension looks for an entry named exactly
            ' like the file itself.
            Select Case Path.GetExtension(filePath).ToLower
                Case ".bdz", ".xml"
                    entryPath = Path.ChangeExtension(filePath, ".xml")
            End Select
            ' Anything other than .xml is extracted as a zip archive. A bare .xml file is copied
            ' into the folder, so the steps below work on the folder the same way in both cases.
            If Not Path.GetExtension(filePath).ToLower = ".xml" Then
                System.IO.Compression.ZipFile.ExtractToDirectory(filePath, tmpPath)
            Else
                File.Copy(filePath, Path.Combine(tmpPath, Path.GetFileName(entryPath)))
            End If
            If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 30, StatusIcon.Message)
            Dim fileInArchive As String = Path.Combine(tmpPath, Path.GetFileName(entryPath))

            ' When the expected name is missing, the first *.badge file that the folder listing
            ' returns is used instead. If there is none, the user is told and Nothing is returned.
            If Not File.Exists(fileInArchive) Then
                Dim badgeFiles = Directory.GetFiles(tmpPath, "*.badge")
                If badgeFiles.Length > 0 Then
                    fileInArchive = badgeFiles(0)
                Else
                    ViewModelLocator.DlgService.ShowMessage("There was an error trying to open the selected badge file. The badge file is corrupt.",
                                           True)
                    Return Nothing
                End If
            End If
            Dim drawingXml = File.ReadAllText(fileInArchive)

            ' Maps the older namespace name in the serialized text to BridaTor.VM. The recovery
            ' calls below re-read the file, so they get the text without this mapping.
            If drawingXml.Contains("BD_Desktop_VM") Then drawingXml = drawingXml.Replace("BD_Desktop_VM", "BridaTor.VM")

            ' Text containing "Size xmlns:" is the old format. A drawing recovered here counts
            ' as new, as a converted one does, so saving it asks for a path.
            If drawingXml.Contains("Size xmlns:") Then
                If ViewModelLocator.DlgService.AskBooleanQuestion("File appears to be in old format. Try to recover the file?") Then
                    drawing = DrawingSerializer.ImportFromXML(File.ReadAllText(fileInArchive), True)
                    If drawing Is Nothing Then ViewModelLocator.DlgService.ShowMessage("Badge file could not be recovered.", True)
                    If drawing IsNot Nothing Then
                        drawing.mSaveStateDisabled = True
                        InitializeDVM(drawing, filePath, tmpPath, notifyProgress)
                        drawing.mSaveStateDisabled = False
                        drawing.IsNew = True
                    End If
                End If
            Else
                ' The namespace-mapped text is tried first. If the user asks for recovery, the
                ' file is read again and imported with the recover flag set to True.
                drawing = DrawingSerializer.ImportFromXML(drawingXml, False)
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
                ' Unlike the recovered old format, a drawing loaded here keeps the IsNew False
                ' that InitializeDVM gives it, so it stays tied to filePath.
                If loadSuccess Then
                    drawing.mSaveStateDisabled = True
                    InitializeDVM(drawing, filePath, tmpPath, notifyProgress)
                    drawing.mSaveStateDisabled = False
                End If
            End If
        End If

        Return drawing
    End Function

    Private Shared Sub InitializeDVM(dvm As DrawingVM, filePath As String, tmpPath As String,
                                     notifyProgress As Boolean)
        If notifyProgress Then ViewModelLocator.Main.NotifyStatusUpdate("Opening drawing", 50, StatusIcon.Message)
        If dvm IsNot Nothing Then
            dvm.Selection.Clear()
            ' IsNew False and FullPath tie the drawing to filePath, and FullPath also sets Title.
            ' Callers that want the drawing to count as new set IsNew back to True afterwards.
            dvm.IsNew = False
            dvm.FullPath = filePath
            ' Restores the back-reference when the imported data source arrived without one.
            If dvm.DataSource.Drawing Is Nothing Then
                dvm.DataSource.Drawing = dvm
            End If
            dvm.TempPath = tmpPath
            If notifyProgress _
                Then ViewModelLocator.Main.NotifyStatusUpdate("Fetching data from source", 70, StatusIcon.Message)

            ' Tables are refreshed before data is fetched. Each command runs only if its
            ' CanExecute allows it, and GetDataCommand gets True as its parameter.
            If dvm.DataSource.RefreshTablesCommand.CanExecute(Nothing) Then _
                                  dvm.DataSource.RefreshTablesCommand.Execute(Nothing)
            If dvm.DataSource.GetDataCommand.CanExecute(Nothing) Then dvm.DataSource.GetDataCommand.Execute(True)

            ' The serializer runs the constructor, whose base undo entry is a blank drawing.
            dvm.UndoStack = New UndoRedoObservableCollection(Of Memento)
            ' The base entry is taken after the data source has been refreshed and fetched, so the
            ' base snapshot holds the source in its loaded state.
            dvm.SaveInitialState()
        End If
    End Sub


    Friend Sub SaveInitialState()
        ' The snapshot is the drawing's XML (ExportToXML with False), zipped. Unlike
        ' SaveStateAndMarkDirty, this ignores SaveStateDisabled, does not mark the drawing dirty
        ' and does not re-check the undo commands.
        Dim m As String = CreateMemento()
        Dim zipped() As Byte = Compression.Zip(m)
        mUndoStack.Push(New Memento() With {.TimeStamp = DateTime.Now, .Description = "Drawing created", .Data = zipped})
    End Sub


    ''' <summary>
    ''' Recording is off for as long as a data-contract deserializer is filling the object, so the
    ''' setters it calls add no undo entries.
    ''' </summary>
    <OnDeserializing> Private Sub OnDeserializing(c As StreamingContext)
        SaveStateDisabled = True
    End Sub


    ''' <summary>
    ''' Turns recording back on once deserialization has finished.
    ''' </summary>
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
            ' There is no equality check, so every assignment, SetMemento's included, refreshes
            ' the layer and child lists, the selection and all commands.
            _Layers = Value
            RaisePropertyChanged("FrontLayers")
            RaisePropertyChanged("BackLayers")
            RaisePropertyChanged("FrontChildren")
            RaisePropertyChanged("BackChildren")
            RaisePropertyChanged("FaceupChildren")
            RaisePropertyChanged("Selection")
            UpdateCommands()
        End Set
    End Property

    <XmlIgnore, IgnoreDataMember>
    Public ReadOnly Property FrontLayers As List(Of Layer)
        Get
            ' The highest ZOrder comes first, so the top layer leads the list.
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
            ' Kept in _Layers order, with no sorting by ZOrder.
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
    Public Property IsNew As Boolean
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
                ' SaveCommand is re-evaluated whenever the dirty state flips. CanClose is derived
                ' from the same field, so it is raised as well.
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
            ' VB's <> treats Nothing and "" alike, so clearing an unset path does nothing. An
            ' empty or Nothing path leaves Title as it was, and "IsDirty" is raised along with
            ' "FullPath".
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
                ' The side switched to gets its own active layer as SelectedLayer, replacing
                ' whatever layer was selected.
                If _IsFront Then
                    If _SelectedLayer IsNot _activeLayer Then
                        _SelectedLayer = _activeLayer
                        RaisePropertyChanged("SelectedLayer")
                    End If
                ElseIf _SelectedLayer IsNot _activeLayerBack Then
                    _SelectedLayer = _activeLayerBack
                    RaisePropertyChanged("SelectedLayer")
                End If
                ' The Flipping message goes out only while recording is on and no snapshot is
                ' being restored, so loads and undo steps flip without it.
                If Not SaveStateDisabled AndAlso Not _InSetMemento Then
                    Messenger.Default.Send(New ApplicationMessage(ApplicationMessageType.Flipping, Me))
                    mFlipAnimationStarted = True
                End If
                ' The side flag reaches FlipSideViewModel 100 ms later through a task continuation
                ' that is not awaited. The setter returns before it runs, and it also runs during
                ' loads and restores.
                Task.Delay(100).ContinueWith(
                    Sub()
                        FlipSideViewModel.SetIsOppositeFlipSide(ViewModelLocator.FlipSide, Not _IsFront)
                    End Sub)

                RaisePropertyChanged("IsFront")
                RaisePropertyChanged("Selection")
                RaisePropertyChanged("FaceupChildren")
                ' The side shown holds another selection and other objects.
                UpdateCommands()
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

                ' Choosing a layer of the hidden side flips the drawing. The IsFront setter then
                ' sets SelectedLayer to that side's active layer, so the chosen layer stays
                ' selected only if it is the active one.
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
            ' Raised only when the collection itself is replaced. Adding or removing guides inside
            ' it raises nothing from this class.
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

    ''' <summary>
    ''' Same pattern as SnapToGrid, without the [Set] helper. Undo for it depends on
    ''' SaveStateOnDrawingPropertyChange, which lists "SnapToGuides".
    ''' </summary>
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
            ' No change notification is raised and no undo entry is recorded when the dictionary
            ' is replaced.
            _LivePrintExpressionBindings = Value
        End Set
    End Property

    Private Sub CopyCurrentSelection()
        ' The serializer is called with True here, and with False for undo snapshots. The text
        ' goes to the clipboard under the custom XPBSelection format, replacing whatever the
        ' clipboard held.
        Dim xmlstring As String = DrawingSerializer.ExportToXML(Me, True)
        Clipboard.Clear()
        Clipboard.SetData("XPBSelection", xmlstring)
        mSuccessivePasteCount = 0
        PasteCommand.RaiseCanExecuteChanged()
    End Sub


    Private Sub DeleteCurrentSelection()
        ' Takes a list copy, so the loop does not walk the live selection while objects are
        ' removed from their layers.
        Dim s = Selection.CurrentSelection.ToList
        ' If any selected object is in the middle of a user transform, nothing is deleted and no
        ' entry is recorded.
        If Not s.Any(Function(selected) selected.IsUserTransforming) Then
            For Each dObj In s
                If Not dObj.IsUserTransforming Then
                    Dim L = GetLayer(dObj)
                    L?.RemoveDrawingObject(dObj)
                End If
            Next
            ' The entry is recorded after removal, so the snapshot no longer holds the objects. An
            ' empty selection still records an entry under the multiple-objects text.
            If s.Count = 1 Then
                SaveStateAndMarkDirty(s(0), "", "Object deleted")
            Else
                SaveStateAndMarkDirty(Nothing, "", "Multiple objects deleted")
            End If
            RaisePropertyChanged("FaceupChildren")
            RaisePropertyChanged("FrontLayers")
            RaisePropertyChanged("BackLayers")
            ' Clearing the selection and renumbering ZOrders both come after the snapshot.
            _Selection.Clear()
            UpdateZIndex()
            RaiseChildrenChanged()
        End If
    End Sub


    Private Function GetLayer(dObj As DrawingObject) As Layer
        ' Returns the first layer that holds the object, or Nothing when none does, which the
        ' caller skips through ?.
        Return _Layers.FirstOrDefault(Function(lr) lr.Children.Contains(dObj))
    End Function


    Private Sub UpdateZIndex()
        ' Only ActiveLayer, the front side's active layer, is renumbered. ZOrders 2, 5, 9 become
        ' 0, 1, 2 with their order kept.
        Dim ordered = (From item In ActiveLayer.Children Order By item.ZOrder Select item).ToList
        For i As Short = 0 To CShort(ordered.Count - 1)
            ordered(i).ZOrder = i
        Next
    End Sub


    Private Shared Function GetBoundingRectangle(items As IEnumerable(Of DrawingObject)) As Rect
        ' Each object adds Location plus Size, and rotation is not taken into account. Objects at
        ' (10,20) sized 30×5 and at (50,0) sized 10×10 give the rectangle from (10,0) to (60,25).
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

    Private Function BelongToSameGroup(item1 As DrawingObject, item2 As DrawingObject) As Boolean
        ' The two roots are compared by reference. Two ungrouped objects are each their own root,
        ' so they count as different groups.
        Dim gr1 = CType(GetGroupRoot(item1), DrawingObject)
        Dim gr2 = CType(GetGroupRoot(item2), DrawingObject)
        Return gr1 Is gr2
    End Function


    Public Shared Sub CopyUIElementToClipboard(element As FrameworkElement)
        ' CInt rounds the actual size to whole pixels. The bitmap is at 96 DPI, which is one pixel
        ' per device-independent unit.
        Dim width As Integer = CInt(element.ActualWidth)
        Dim height As Integer = CInt(element.ActualHeight)
        Dim bmpCopy = New RenderTargetBitmap(width, height, 96, 96, PixelFormats.[Default])
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            ' Painting through a VisualBrush draws the element at the origin of the DrawingVisual,
            ' so its position within its parent does not shift the copy.
            Dim vb = New VisualBrush(element)
            dc.DrawRectangle(vb, Nothing, New Rect(New Point(), New Size(width, height)))
        End Using
        bmpCopy.Render(dv)
        Clipboard.SetImage(bmpCopy)
    End Sub

    ''' <summary>
    ''' There are three sender cases. A DrawingObject changing geometry while IsUserTransforming
    ''' records nothing; any other DrawingObject change records; and any other sender, or none,
    ''' always records.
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
                ' With no description, one is built from the sender and prop. An object named Logo
                ' changing PivotX gives "Logo Pivot changed", an unnamed layer gives "Layer "
                ' followed by prop and " changed", and a Nothing sender gives prop followed by "
                ' changed".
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
                ' Each entry is the whole drawing as zipped XML. UndoStack is raised and both undo
                ' commands re-check before the drawing is marked dirty.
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
            ' Friend so that InitializeDVM can swap in a fresh stack after loading.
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
        ' False here, True in CopyCurrentSelection. Undo entries and SaveInitialState both take
        ' their snapshot through this method.
        Return DrawingSerializer.ExportToXML(Me, False)
    End Function

    Private Sub SetMemento(mem As String)
        ' The snapshot is imported into a separate DrawingVM and its values are copied onto this
        ' one, so bindings to this instance stay valid after undo or redo.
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
            ' These go through the setters, so the restored print settings get the restored size
            ' and the undo handler, the old ones are detached, and the data source is pointed back
            ' at this drawing.
            Size = dvm.Size
            Title = dvm.Title
            Zoom = dvm._Zoom
            PrintSettings = dvm.PrintSettings
            DataSource = dvm.DataSource
            ' Set after DataSource, so the next MatchedPhotos read can join the restored mappings
            ' against the restored table.
            MatchedPhotosSerialized = dvm.MatchedPhotosSerialized
            OrphanPhotos = dvm.OrphanPhotos
            ' Layers are set before the active layers, and both before IsFront, so that a side
            ' change inside the IsFront setter picks the restored active layer.
            Layers = dvm._Layers
            ActiveLayer = dvm._activeLayer
            ActiveLayerBack = dvm._activeLayerBack

            IsFront = dvm.IsFront
            HGuides = dvm.HGuides
            VGuides = dvm.VGuides

            ' Set explicitly because the IsFront setter touches SelectedLayer only when the side
            ' actually changes.
            SelectedLayer = If(IsFront, ActiveLayer, ActiveLayerBack)

            ' The restored objects come from a fresh import, so undo tracking and the selection
            ' watch have to be attached to them here.
            For Each itm In FrontChildren.Concat(BackChildren)
                ' Each lambda captures its own itm, so an object's changes are recorded with that
                ' object as the sender.
                AddHandler itm.PropertyChanged, Sub(sender, e) SaveStateOnObjectPropertyChange(itm, e.PropertyName)
                WatchSelection(itm)
            Next
        End If
        ' Cleared only after the handlers are attached, so nothing set in this method records an
        ' entry.
        _InSetMemento = False
    End Sub

    Friend Sub SaveStateOnObjectPropertyChange(item As DrawingObject, prop As String)
        ' Selection changes never create undo entries, nor does a symbol's outline, which follows
        ' its SymbolType. This list is wider than the one in
        ' SaveStateAndMarkDirty, so MinX, MaxY, Width and similar are also skipped during a
        ' user transform.
        If prop <> "IsSelected" AndAlso Not (TypeOf item Is Symbol AndAlso prop = "Data") Then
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
