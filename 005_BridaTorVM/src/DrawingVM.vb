Imports System.Drawing.Printing
Imports System.Runtime.Serialization
Imports System.Windows.Media.Effects
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Threading
Imports CsvHelper
Imports GalaSoft.MvvmLight.Command
Imports BridaTor.Common
Imports BridaTor.DAL
Imports Selection = BridaTor.Common.Selection
Imports System.Windows.Media
Imports DynamicExpresso

Partial Public Class DrawingVM
    Inherits PaneVM
    Implements IDisposable

    ' private stuff
    Private mLastGeneratedLayerNumber As Integer
    Private mLastGeneratedDrawingObjectNumbers As Dictionary(Of String, Integer)
    Private mTempPath As String
    Private mSuccessivePasteCount As Integer
    Private bRaiseExceptionOnError As Boolean

    ' exposed stuff
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AddLayerCommand As RelayCommand(Of Boolean)

    ''' <summary>
    ''' The XmlIgnore and IgnoreDataMember pair keeps each command out of both XmlSerializer and
    ''' DataContractSerializer output, so commands are not written into a saved document. A new
    ''' command property needs the same two attributes.
    ''' </summary>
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

    ''' <summary>
    ''' XmlSerializer writes only public members, so these protected and private fields reach
    ''' XML output only through public properties that expose them.
    ''' </summary>
    Protected _MatchedPhotos As DataRowPhotos
    Protected _OrphanPhotos As System.Collections.ObjectModel.ObservableCollection(Of PhotoItem)
    Private _Field1SelectedIndex As Integer
    Private _Field2SelectedIndex As Integer

    Private _Selection As Selection
    Private _Size As SizeClass
    Private _FrameSize As SizeClass
    ''' <summary>
    ''' Point and FontFamily resolve to the WPF types because only System.Drawing.Printing is
    ''' imported, not System.Drawing itself. Importing System.Drawing would make both names
    ''' ambiguous.
    ''' </summary>
    Private _MousePosition As Point
    Private _PrintSettings As PrintSettings
    Private _DataSource As DataSource
    Private _Zoom As Double
    Private _FrontSideOpacity As Double
    Private _SnapToGrid As Boolean
    Private _DefaultFontFamily As FontFamily
    Private _DefaultFontSize As Double
    Private _ID As Guid
    ''' <summary>
    ''' A plain List raises no change notification, so adding or removing layers does not by
    ''' itself update bound views.
    ''' </summary>
    Private _Layers As List(Of Layer)
    Private _isNew As Boolean
    Private _isDirty As Boolean
    Private _CloseContainsCancel As Boolean
    Private _fullPath As String
    Private _IsFront As Boolean
    Private _activeLayer As Layer
    Private _activeLayerBack As Layer
    Private _SelectedLayer As Layer
    ''' <summary>
    ''' ObservableCollection raises CollectionChanged only when guides are added, removed,
    ''' replaced or moved, or the list is reset. Changing the value held by an existing guide
    ''' does not raise it.
    ''' </summary>
    Private _HGuides As System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
    Private _VGuides As System.Collections.ObjectModel.ObservableCollection(Of ValueByRef(Of Double))
    Private _SnapToGuides As Boolean
    ''' <summary>
    ''' With the default string comparer, keys are matched case-sensitively, and Add with a key
    ''' that is already present throws.
    ''' </summary>
    Private _LivePrintExpressionBindings As Dictionary(Of String, String)
    Private mUndoStack As UndoRedoObservableCollection(Of DrawingVM.Memento)
    Private mFlipAnimationStarted As Boolean
    Private mSaveStateDisabled As Boolean
    Private _InSetMemento As Boolean
    Private disposedValue As Boolean

End Class
