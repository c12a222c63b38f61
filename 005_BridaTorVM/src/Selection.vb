' Presents the selected objects of a drawing as one bindable object, so a property panel can show
' and edit them together. No selection list is stored here: each member reads the IsSelected flags
' of the drawing's FaceupChildren again, so Drawing must be assigned before anything else is used.
' Getters report the value of the first selected object of the matching kind, or a fixed default
' when there is none. Setters write the value to every selected object of that kind and skip the
' others. The selection methods change the flags, keeping locked objects selected when clearing,
' then announce a change for all properties; the commands open dialogs to pick image files or edit
' an expression binding of the first selected object.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' The RaisePropertyChanged used below comes from MvvmLight's ObservableObject. Most setters in
''' this class raise no notification on this object; only the selection methods, DesignerText,
''' SameAsDesignerText and the expression command announce changes here.
''' </summary>
Public Class Selection
    Inherits ObservableObject

    ''' <summary>
    ''' Nearly every member dereferences this field through CurrentSelection, FirstSelectedObject or
    ''' Length, so reading or writing a selection property before Drawing is assigned fails with a
    ''' null reference.
    ''' </summary>
    Private _Drawing As DrawingVM
    Private _Rotation As Double = 0
    Public Property Drawing() As DrawingVM
        Get
            Return _Drawing
        End Get
        Set(ByVal Value As DrawingVM)
            ' Assigning a different drawing raises no notification, so bound values show the new
            ' drawing only after a later notification, such as the one raised by the selection
            ' methods.
            _Drawing = Value
        End Set
    End Property
    ''' <summary>
    ''' All the currently selected objects in the drawing.
    ''' </summary>
    Public ReadOnly Property CurrentSelection() As IEnumerable(Of DrawingObject)
        Get
            ' The Where query is deferred and runs again each time it is enumerated, so it always
            ' reflects the current IsSelected flags and keeps the order of FaceupChildren.
            Return _Drawing.FaceupChildren.Where(Function(DObj) DObj.IsSelected)
        End Get
    End Property
    ''' <summary>
    ''' The first selected object or Nothing if no object is selected.  This is only used for determining some
    ''' default value and should not be used for modifications.
    ''' </summary>
    Public ReadOnly Property FirstSelectedObject() As DrawingObject
        Get
            ' Each read scans FaceupChildren from the start until it finds a selected object, and
            ' most getters below read it two or three times. With a mixed selection, the value
            ' shown is always that of the earliest selected object in FaceupChildren order.
            Return _Drawing.FaceupChildren.FirstOrDefault(Function(DObj) DObj.IsSelected)
        End Get
    End Property

#Region "DrawingSurface Properties (used for binding to all DrawingObjects)"
    ''' <summary>
    ''' The transparency of all selected objects.  If no object is selected it will default to 1
    ''' (fully opaque).
    ''' </summary>
    Public Property Opacity() As Double
        Get
            ' This pattern runs through the region. If three objects with opacities 0.5, 1 and 0.2
            ' are selected in that order, the getter returns 0.5. Writing 0.8 then sets all three
            ' to 0.8, and with nothing selected the write does nothing.
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.Opacity
            End If
            Return 1
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.Opacity = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The layer order of all selected objects.  Zero if no object is selected.
    ''' </summary>
    Public Property ZOrder() As Int16
        Get
            ' The setter gives every selected object the same ZOrder. A selection on layers 1, 2
            ' and 3 ends up with all three objects storing the one chosen value.
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.ZOrder
            End If
            Return 0
        End Get
        Set(ByVal Value As Int16)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.ZOrder = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Is the first selected object a group member?
    ''' </summary>
    Public Property IsGroup() As Boolean
        Get
            ' AndAlso short-circuits, so an empty selection yields False without reading members
            ' of a missing object.
            Return FirstSelectedObject IsNot Nothing AndAlso FirstSelectedObject.IsGroup
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.IsGroup = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The ParentID of all selected objects.  Nothing if no object is selected.
    ''' </summary>
    Public Property ParentID() As Object
        Get
            ' ParentID is typed Object, so whatever value is given, Nothing included, is passed
            ' unchanged to every selected object.
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.ParentID
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Object)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.ParentID = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Is any object selected?
    ''' </summary>
    Public Property IsSelected() As Boolean
        Get
            ' FirstSelectedObject is found because its IsSelected is True, so this reads True
            ' exactly when at least one object is selected. Setting False deselects every selected
            ' object, locked ones included, and unlike Clear it raises no change on this object.
            ' Setting True changes nothing, because the loop visits only objects that are already
            ' selected.
            Return FirstSelectedObject IsNot Nothing AndAlso FirstSelectedObject.IsSelected
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.IsSelected = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Is the first selected object visible?
    ''' </summary>
    Public Property IsVisible() As Boolean
        Get
            ' False is returned both for an empty selection and for a hidden first object, so this
            ' value alone cannot tell the two cases apart.
            Return FirstSelectedObject IsNot Nothing AndAlso FirstSelectedObject.IsVisible
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.IsVisible = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Is the first selected object locked?
    ''' </summary>
    Public Property IsLocked() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso FirstSelectedObject.IsLocked
        End Get
        Set(ByVal Value As Boolean)
            ' The lock set here changes how the selection methods below treat each object.
            ' ClearInternal keeps locked objects selected, and SelectAll does not add locked
            ' objects that are not yet selected.
            For Each DObj As DrawingObject In CurrentSelection
                DObj.IsLocked = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The X axis location of the selected objects.
    ''' </summary>
    Public Property LocationX() As Double
        Get
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.Location.X
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                ' Location is changed one coordinate at a time, and that does not announce
                ' anything by itself. The object's Location notification is therefore raised by
                ' hand after each write, here, in LocationY and in MoveLocationByOffset.
                DObj.Location.X = Value
                DObj.RaisePropertyChanged("Location")
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The Y axis location of the selected objects.
    ''' </summary>
    Public Property LocationY() As Double
        Get
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.Location.Y
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.Location.Y = Value
                DObj.RaisePropertyChanged("Location")
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Move all selected objects by an offset relative to their current location.
    ''' </summary>
    ''' <param name="offset">The amount to offset by in both X and Y.</param>
    Public Sub MoveLocationByOffset(ByVal offset As Point)
        ' Every selected object moves by the same amount, so their relative positions are kept.
        ' With an offset of (5, -2), objects at (10, 10) and (40, 0) move to (15, 8) and (45, -2).
        ' Unlike Width and Height, no label font is refitted here, since sizes do not change.
        For Each DObj As DrawingObject In CurrentSelection
            DObj.Location.X += offset.X
            DObj.Location.Y += offset.Y
            DObj.RaisePropertyChanged("Location")
        Next DObj
    End Sub
    ''' <summary>
    ''' The X axis size of the selected objects.
    ''' </summary>
    Public Property Width() As Double
        Get
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.Size.Width
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                ' Size is also changed in place, so its notification is raised by hand, as with
                ' Location.
                DObj.Size.Width = Value
                DObj.RaisePropertyChanged("Size")
                If TypeOf DObj Is Label AndAlso CType(DObj, Label).AutoFontSize Then
                    ' Each auto-sized label is fitted to its own shown text: DesignerText when it
                    ' follows its designer text, otherwise Text. If that string is Nothing or
                    ' empty, no font size is recomputed.
                    Dim lbl As Label = CType(DObj, Label)
                    ' For a label with SameAsDesignerText True and an empty DesignerText, no refit
                    ' happens even when Text holds something, because only DesignerText is
                    ' considered in that case.
                    If Not String.IsNullOrEmpty(If(lbl.SameAsDesignerText, lbl.DesignerText, lbl.Text)) Then
                        lbl.ComputeAutoFontSize(If(lbl.SameAsDesignerText, lbl.DesignerText, lbl.Text))
                    End If
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The Y axis size of the selected objects.
    ''' </summary>
    Public Property Height() As Double
        Get
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.Size.Height
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.Size.Height = Value
                DObj.RaisePropertyChanged("Size")
                ' Same rule as Width: auto-sized labels are refitted to their own text after the
                ' new height is stored.
                If TypeOf DObj Is Label AndAlso CType(DObj, Label).AutoFontSize Then
                    Dim lbl As Label = CType(DObj, Label)
                    If Not String.IsNullOrEmpty(If(lbl.SameAsDesignerText, lbl.DesignerText, lbl.Text)) Then
                        lbl.ComputeAutoFontSize(If(lbl.SameAsDesignerText, lbl.DesignerText, lbl.Text))
                    End If
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The X axis pivot of the selected objects.
    ''' </summary>
    Public Property PivotX() As Double
        Get
            ' Pivot values are copied unchanged to every selected object, with no scaling or range
            ' check in this setter.
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.PivotX
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.PivotX = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The Y axis pivot of the selected objects.
    ''' </summary>
    Public Property PivotY() As Double
        Get
            If FirstSelectedObject IsNot Nothing Then
                Return FirstSelectedObject.PivotY
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                DObj.PivotY = Value
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The rotation along the Z-axis of the selected rectangular objects.
    ''' </summary>
    Public Property Rotation() As Double
        Get
            ' Objects that are not RectangularObject neither supply nor receive a rotation. If the
            ' first selected object is some other kind and a later one is rectangular, the getter
            ' still returns 0, because only the first object is examined.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is RectangularObject Then
                Return CType(FirstSelectedObject, RectangularObject).Rotation
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is RectangularObject Then
                    CType(DObj, RectangularObject).Rotation = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The border thickness of the selected shapes.
    ''' </summary>
    Public Property BorderThickness() As Integer
        Get
            ' From here on, each property targets one kind of object. The getter returns the first
            ' selected object's value only if that object is of the kind, otherwise a default. The
            ' setter updates the matching objects and silently skips all others, so a mixed
            ' selection is only partly changed.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Shape Then
                Return CType(FirstSelectedObject, Shape).BorderThickness
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Shape Then
                    CType(DObj, Shape).BorderThickness = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The border style of the selected shapes.
    ''' </summary>
    Public Property BorderStyle() As DoubleCollection
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Shape Then
                ' The same DoubleCollection instance is handed to every selected shape; this loop
                ' makes no copy.
                Return CType(FirstSelectedObject, Shape).BorderStyle
            End If
            Return Nothing
        End Get
        Set(ByVal Value As DoubleCollection)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Shape Then
                    CType(DObj, Shape).BorderStyle = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The BarcodeType of the selected barcodes.
    ''' </summary>
    Public Property BarcodeType() As BarcodeType
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Barcode Then
                Return CType(FirstSelectedObject, Barcode).BarcodeType
            End If
            Return Nothing
        End Get
        Set(ByVal Value As BarcodeType)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Barcode Then
                    CType(DObj, Barcode).BarcodeType = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The Data of the selected barcodes.
    ''' </summary>
    Public Property Data() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Barcode Then
                Return CType(FirstSelectedObject, Barcode).Data
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Barcode Then
                    ' Data and DesignerData are set independently here: unlike DesignerText for
                    ' labels, writing DesignerData does not copy anything into Data.
                    CType(DObj, Barcode).Data = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The designer data of the selected barcodes.
    ''' </summary>
    Public Property DesignerData() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Barcode Then
                Return CType(FirstSelectedObject, Barcode).DesignerData
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Barcode Then
                    CType(DObj, Barcode).DesignerData = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The stretch type of the selected barcodes and images.
    ''' </summary>
    Public Property Stretch() As Stretch
        Get
            ' No Nothing check is needed: TypeOf ... Is gives False for Nothing, so an empty
            ' selection falls through to Stretch.None, as does a first object that is neither a
            ' barcode nor an image.
            If TypeOf FirstSelectedObject Is Barcode Then
                Return CType(FirstSelectedObject, Barcode).Stretch
            ElseIf TypeOf FirstSelectedObject Is Image Then
                Return CType(FirstSelectedObject, Image).Stretch
            End If
            Return System.Windows.Media.Stretch.None
        End Get
        Set(ByVal Value As Stretch)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Barcode Then
                    CType(DObj, Barcode).Stretch = Value
                ElseIf TypeOf DObj Is Image Then
                    CType(DObj, Image).Stretch = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The source of the selected images.
    ''' </summary>
    Public Property Source() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Image Then
                Return CType(FirstSelectedObject, Image).Source
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    CType(DObj, Image).Source = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The designer source of the selected images.
    ''' </summary>
    Public Property DesignerSource() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Image Then
                Return CType(FirstSelectedObject, Image).DesignerSource
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    CType(DObj, Image).DesignerSource = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The transparent color the selected images.
    ''' </summary>
    Public Property TransparencyColor() As Color
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Image Then
                ' Color is a structure, so Return Nothing gives its default value rather than a
                ' null reference.
                Return CType(FirstSelectedObject, Image).TransparencyColor
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Color)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    CType(DObj, Image).TransparencyColor = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The transparency tolerance for TransparencyColor for the selected images.
    ''' </summary>
    Public Property TransparencyTolerance() As Byte
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Image Then
                ' Being a Byte, the tolerance is limited to 0 through 255 by its type; 0 is
                ' returned when the first selected object is not an image.
                Return CType(FirstSelectedObject, Image).TransparencyTolerance
            End If
            Return 0
        End Get
        Set(ByVal Value As Byte)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    CType(DObj, Image).TransparencyTolerance = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The text for the selected labels.
    ''' </summary>
    Public Property Text() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).Text
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    ' Text is written to every selected label whatever its SameAsDesignerText
                    ' setting, and this setter leaves that flag alone. A later DesignerText write
                    ' replaces Text again on labels that follow their designer text.
                    CType(DObj, Label).Text = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Should the label have a border?
    ''' </summary>
    Public Property ShowBorder() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label AndAlso CType(FirstSelectedObject, Label).ShowBorder
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).ShowBorder = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The designer text for the selected labels.
    ''' </summary>
    Public Property DesignerText() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).DesignerText
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            ' textChanged records whether at least one label copied the value into Text, so Text
            ' is announced once after the loop rather than once per label. Take label A, which
            ' follows its designer text, and label B, which does not: both get the new
            ' DesignerText, only A's Text changes, and one Text notification is raised. If no
            ' selected label follows its designer text, no Text notification is raised.
            Dim textChanged As Boolean = False
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    Dim lbl As Label = CType(DObj, Label)
                    lbl.DesignerText = Value
                    If lbl.SameAsDesignerText Then
                        lbl.Text = Value
                        If Not textChanged Then textChanged = True
                    End If
                End If
            Next DObj
            If textChanged Then RaisePropertyChanged("Text")
        End Set
    End Property
    ''' <summary>
    ''' Whether the label should just inherit its text from the designer data source
    ''' </summary>
    Public Property SameAsDesignerText() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label AndAlso CType(FirstSelectedObject, Label).SameAsDesignerText
        End Get
        Set(ByVal Value As Boolean)
            ' Here textChanged only records that a label was found. Both notifications are raised
            ' whenever the selection holds a label, whether or not any text actually changed. This
            ' setter itself copies no text between DesignerText and Text.
            Dim textChanged As Boolean = False
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).SameAsDesignerText = Value
                    If Not textChanged Then textChanged = True
                End If
            Next DObj
            If textChanged Then
                RaisePropertyChanged("SameAsDesignerText")
                RaisePropertyChanged("Text")
            End If
        End Set

    End Property
    ''' <summary>
    ''' The font for the selected labels.
    ''' </summary>
    Public Property FontFamily() As FontFamily
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).FontFamily
            End If
            Return Nothing
        End Get
        Set(ByVal Value As FontFamily)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).FontFamily = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The point size of the selected labels.
    ''' </summary>
    Public Property FontSize() As Double
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).FontSize
            End If
            ' Return Nothing on a Double property yields 0, so 0 is shown when the first selected
            ' object is not a label.
            Return Nothing
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).FontSize = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The auto font size property of the selected labels.
    ''' </summary>
    Public Property AutoFontSize() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label AndAlso CType(FirstSelectedObject, Label).AutoFontSize
        End Get
        Set(ByVal Value As Boolean)
            ' Switching AutoFontSize on does not call ComputeAutoFontSize here. In this class,
            ' only the Width and Height setters refit auto-sized labels.
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).AutoFontSize = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The font style for the selected labels.
    ''' </summary>
    Public Property FontStyle() As FontStyle
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).FontStyle
            End If
            ' FontStyle is a structure, so Nothing gives its default value when no label comes
            ' first.
            Return Nothing
        End Get
        Set(ByVal Value As FontStyle)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).FontStyle = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The text wrapping type for the selected labels.
    ''' </summary>
    Public Property TextWrapping() As TextWrapping
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).TextWrapping
            End If
            ' WrapWithOverflow, not the enum's first member, is the value reported when the first
            ' selected object is not a label.
            Return System.Windows.TextWrapping.WrapWithOverflow
        End Get
        Set(ByVal Value As TextWrapping)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).TextWrapping = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The font stretch for the selected labels.
    ''' </summary>
    Public Property FontStretch() As FontStretch
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).FontStretch
            End If
            Return Nothing
        End Get
        Set(ByVal Value As FontStretch)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).FontStretch = Value
                End If
            Next DObj
        End Set

    End Property
    ''' <summary>
    ''' The line height for the selected labels.
    ''' </summary>
    Public Property LineHeight() As Double
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).LineHeight
            End If
            ' As with FontSize, Nothing becomes 0 for this Double when no label comes first.
            Return Nothing
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).LineHeight = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The font weight for the selected labels.
    ''' </summary>
    Public Property FontWeight() As FontWeight
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).FontWeight
            End If
            Return Nothing
        End Get
        Set(ByVal Value As FontWeight)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).FontWeight = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The text decoration for the selected labels.
    ''' </summary>
    Public Property TextDecoration() As TextDecorationType
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).TextDecoration
            End If
            ' The default reported without a label is TextDecorationType.None.
            Return TextDecorationType.None
        End Get
        Set(ByVal Value As TextDecorationType)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).TextDecoration = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The horizontal alignment for the selected labels.
    ''' </summary>
    Public Property HorizontalAlignment() As HorizontalAlignment
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).HorizontalAlignment
            End If
            ' For this WPF enum, Nothing yields the member with value 0, Left. TextAlignment
            ' likewise falls back to Left, and VerticalAlignment to Top.
            Return Nothing
        End Get
        Set(ByVal Value As HorizontalAlignment)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).HorizontalAlignment = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The text alignment for the selected labels.
    ''' </summary>
    Public Property TextAlignment() As TextAlignment
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).TextAlignment
            End If
            Return Nothing
        End Get
        Set(ByVal Value As TextAlignment)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).TextAlignment = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The vertical alignment for the selected labels.
    ''' </summary>
    Public Property VerticalAlignment() As VerticalAlignment
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Label Then
                Return CType(FirstSelectedObject, Label).VerticalAlignment
            End If
            Return Nothing
        End Get
        Set(ByVal Value As VerticalAlignment)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Label Then
                    CType(DObj, Label).VerticalAlignment = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The thickness of the selected lines.
    ''' </summary>
    Public Property Thickness() As Integer
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Line Then
                ' Thickness applies only to Line objects; shapes keep their own BorderThickness,
                ' which is set through a separate property.
                Return CType(FirstSelectedObject, Line).Thickness
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Line Then
                    CType(DObj, Line).Thickness = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' For lines the X axis point of the first end.
    ''' </summary>
    Public Property X1() As Double
        Get
            ' Each endpoint coordinate is written on its own. Setting X1 to 20 on two selected
            ' lines whose first ends lie at X 10 and 30 puts both first ends at X 20, while X2, Y1
            ' and Y2 stay as they were.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Line Then
                Return CType(FirstSelectedObject, Line).X1
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Line Then
                    CType(DObj, Line).X1 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' For lines the Y axis point of the first end.
    ''' </summary>
    Public Property Y1() As Double
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Line Then
                Return CType(FirstSelectedObject, Line).Y1
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Line Then
                    CType(DObj, Line).Y1 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' For lines the X axis point of the second end.
    ''' </summary>
    Public Property X2() As Double
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Line Then
                Return CType(FirstSelectedObject, Line).X2
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Line Then
                    CType(DObj, Line).X2 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' For lines the Y axis point of the second end.
    ''' </summary>
    Public Property Y2() As Double
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Line Then
                Return CType(FirstSelectedObject, Line).Y2
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Line Then
                    CType(DObj, Line).Y2 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The track 1 data for the selected magstripes.
    ''' </summary>
    Public Property Track1() As String
        Get
            ' Track strings are passed unchanged to every selected magstripe, with no length or
            ' character check in this class.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Magstripe Then
                Return CType(FirstSelectedObject, Magstripe).Track1
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Magstripe Then
                    CType(DObj, Magstripe).Track1 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The track 2 data for the selected magstripes.
    ''' </summary>
    Public Property Track2() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Magstripe Then
                Return CType(FirstSelectedObject, Magstripe).Track2
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Magstripe Then
                    CType(DObj, Magstripe).Track2 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The track 3 data for the selected magstripes.
    ''' </summary>
    Public Property Track3() As String
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Magstripe Then
                Return CType(FirstSelectedObject, Magstripe).Track3
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Magstripe Then
                    CType(DObj, Magstripe).Track3 = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Display track data for the selected magstripes.
    ''' </summary>
    Public Property DisplayTrackData() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Magstripe AndAlso CType(FirstSelectedObject, Magstripe).DisplayTrackData
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Magstripe Then
                    CType(DObj, Magstripe).DisplayTrackData = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Display magstripe band for the selected magstripes.
    ''' </summary>
    Public Property DisplayBand() As Boolean
        Get
            Return FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Magstripe AndAlso CType(FirstSelectedObject, Magstripe).DisplayBand
        End Get
        Set(ByVal Value As Boolean)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Magstripe Then
                    CType(DObj, Magstripe).DisplayBand = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' The number of sides for selected ngons.
    ''' </summary>
    Public Property Sides() As Integer
        Get
            ' Sides is copied unchanged to every selected NGon; this setter applies no lower or
            ' upper bound.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is NGon Then
                Return CType(FirstSelectedObject, NGon).Sides
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is NGon Then
                    CType(DObj, NGon).Sides = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Corner radius for selected rectangles.
    ''' </summary>
    Public Property CornerRadius() As Integer
        Get
            ' Only Rectangle objects take part; other rectangular objects neither report nor
            ' receive a corner radius.
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Rectangle Then
                Return CType(FirstSelectedObject, Rectangle).CornerRadius
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Rectangle Then
                    CType(DObj, Rectangle).CornerRadius = Value
                End If
            Next DObj
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the SymbolType for the Symbol Class.
    ''' </summary>
    Public Property SymbolType() As SymbolType
        Get
            If FirstSelectedObject IsNot Nothing AndAlso TypeOf FirstSelectedObject Is Symbol Then
                Return CType(FirstSelectedObject, Symbol).SymbolType
            End If
            ' When the first selected object is not a Symbol, Diamond is reported rather than the
            ' enum's first member.
            Return VM.SymbolType.Diamond
        End Get
        Set(ByVal Value As SymbolType)
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Symbol Then
                    CType(DObj, Symbol).SymbolType = Value
                End If
            Next DObj
        End Set
    End Property
#End Region
#Region "Commands"
    ''' <summary>
    ''' [Exec] Select an image file for adding to the selected images.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property SelectImageCommand() As RelayCommand = New RelayCommand(AddressOf SelectImage_Executed)
    ''' <summary>
    ''' SelectImageCommand runs this. Its RelayCommand has no can-execute function, so it is always
    ''' enabled, even with no image selected, and a chosen file then changes nothing. The command
    ''' properties carry attributes that leave them out of XML and data-contract serialization. The
    ''' chosen path replaces Source on every selected image.
    ''' </summary>
    Private Sub SelectImage_Executed()
        Dim filename As String = ViewModelLocator.DlgService.ShowOpen(Common.FileFilterType.AllSupportedPictures, "", "")
        ' Only a non-empty file name changes anything; otherwise the selection is left as it was.
        If filename <> "" Then
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    CType(DObj, Image).Source = filename
                End If
            Next DObj
        End If
    End Sub
    ''' <summary>
    ''' [Exec] Select an image file to use as the designer image of the selected images.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property SelectDesignerImageCommand() As RelayCommand = New RelayCommand(AddressOf SelectDesignerImage_Executed)
    ''' <summary>
    ''' SelectImage stores the path, but this reads the whole file once and stores its bytes as a
    ''' Base64 string, so the picture is embedded in each image object. Base64 turns every 3 bytes
    ''' into 4 characters, so a 3000-byte file becomes a 4000-character string.
    ''' </summary>
    Private Sub SelectDesignerImage_Executed()
        Dim filename As String = ViewModelLocator.DlgService.ShowOpen(Common.FileFilterType.AllSupportedPictures, "", "")
        Dim designerBase64 As String
        If filename <> "" Then
            ' The file is read before the loop, so if ReadAllBytes throws, the exception leaves
            ' this method and no image has been changed.
            designerBase64 = Convert.ToBase64String(File.ReadAllBytes(filename))
            For Each DObj As DrawingObject In CurrentSelection
                If TypeOf DObj Is Image Then
                    Dim Img As Image = CType(DObj, Image)
                    Img.DesignerSource = designerBase64
                    ' An image with no Source yet takes the embedded designer data as its Source;
                    ' an image that already has a Source keeps it.
                    If String.IsNullOrEmpty(Img.Source) Then
                        Img.Source = Img.DesignerSource
                    End If
                End If
            Next DObj
        End If
    End Sub
    ''' <summary>
    ''' Clears the designer image from the selected images.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property ClearDesignerImageCommand() As RelayCommand = New RelayCommand(AddressOf ClearDesignerImage_Executed)
    ''' <summary>
    ''' Only DesignerSource is cleared. A Source that SelectDesignerImage earlier filled from the
    ''' designer data stays in place.
    ''' </summary>
    Private Sub ClearDesignerImage_Executed()
        For Each DObj As DrawingObject In CurrentSelection
            If TypeOf DObj Is Image Then
                CType(DObj, Image).DesignerSource = Nothing
            End If
        Next DObj
    End Sub

#End Region
    ''' <summary>
    ''' Open the expression (data) binding editor for a specific property.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property EditExpressionCommand() As RelayCommand(Of String) = New RelayCommand(Of String)(AddressOf EditExpressionBinding_Executed, Function(prop) True)
    ''' <summary>
    ''' Only the first selected object is edited, even when several are selected. Its current
    ''' expression for prop, if there is one, is loaded and passed to the editor. A Nothing result
    ''' leaves the bindings unchanged; a blank or whitespace-only result removes the binding for
    ''' prop; anything else adds it or replaces it. The can-execute function always returns True.
    ''' </summary>
    Private Sub EditExpressionBinding_Executed(ByVal prop As String)
        If Me.FirstSelectedObject IsNot Nothing Then
            Dim expr As String = ""
            Me.FirstSelectedObject.ExpressionBindings.TryGetValue(prop, expr)
            Dim value As String = ViewModelLocator.DlgService.ShowExpressionBindingEditor(prop, expr)
            If value IsNot Nothing Then
                If value.Trim() = "" Then
                    If Me.FirstSelectedObject.ExpressionBindings.ContainsKey(prop) Then
                        Me.FirstSelectedObject.ExpressionBindings.Remove(prop)
                    End If
                Else
                    Me.FirstSelectedObject.ExpressionBindings(prop) = value
                End If
                ' Editing the bindings raises nothing on this object, so the drawing's Selection
                ' property and that selection's FirstSelectedObject are announced for bound views
                ' to read them again.
                _Drawing.RaisePropertyChanged("Selection")
                _Drawing.Selection.RaisePropertyChanged("FirstSelectedObject")
            End If
        End If
    End Sub
#Region "Selection Methods"
    ''' <summary>
    ''' Clear the current selection.
    ''' </summary>
    Public Sub Clear()
        ClearInternal()
        ' Every property is read from the selected objects, so all are announced again whenever
        ' objects are selected or deselected.
        RaisePropertyChanged(String.Empty)
    End Sub
    ''' <summary>
    ''' Nothing is raised here, so the public callers raise one notification after all of their
    ''' steps, not one per step.
    ''' </summary>
    Private Sub ClearInternal()
        For Each DObj As DrawingObject In CurrentSelection
            ' Each object's own lock decides whether it stays selected.
            If Not DObj.IsLocked Then DObj.IsSelected = False
        Next DObj
    End Sub
    ''' <summary>
    ''' Select every unlocked object in the drawing.
    ''' </summary>
    Public Sub SelectAll()
        ' Locked objects that were already selected stay selected, because ClearInternal keeps
        ' them, but locked objects not yet selected are not added. With A unlocked, B locked and
        ' selected, and C locked and unselected, A and B end up selected and C does not.
        ClearInternal()
        For Each DObj As DrawingObject In _Drawing.FaceupChildren
            If Not DObj.IsLocked Then DObj.IsSelected = True
        Next DObj
        RaisePropertyChanged(String.Empty)
    End Sub
    ''' <summary>
    ''' Select only an item and not any other object.
    ''' </summary>
    ''' <param name="item">The item to be selected.</param>
    Public Sub SelectItem(ByVal item As ISelectable)
        ' Locked objects that were selected stay selected along with item, so the result is not
        ' always a single object. AddInternal does not check the lock, so a locked item is still
        ' selected.
        ClearInternal()
        AddInternal(item)
        RaisePropertyChanged(String.Empty)
    End Sub
    ''' <summary>
    ''' Add an item to the selection.  If it is a group then all members are selected as well.
    ''' </summary>
    ''' <param name="item">The item(s) to add.</param>
    Public Sub Add(ByVal item As ISelectable)
        ' Nothing is deselected first; the item and any group members join the current selection.
        AddInternal(item)
        RaisePropertyChanged(String.Empty)
    End Sub
    ''' <summary>
    ''' The actual logic of adding to the selection.
    ''' </summary>
    ''' <param name="item">The item to be added.</param>
    Private Sub AddInternal(ByVal item As ISelectable)
        ' A groupable item is expanded to the list GetGroupMembers returns, and each entry in that
        ' list is flagged as selected; a plain selectable item is flagged on its own.
        Dim items As List(Of IGroupable)
        If TypeOf item Is IGroupable Then
            items = _Drawing.GetGroupMembers(TryCast(item, IGroupable))
            For Each i As IGroupable In items
                CType(i, ISelectable).IsSelected = True
            Next i
        Else
            item.IsSelected = True
        End If
    End Sub
    ''' <summary>
    ''' Remove the specified item from the selection or groups if item is a group member.
    ''' </summary>
    ''' <param name="item">The item to be removed from the selection.</param>
    Public Sub Remove(ByVal item As ISelectable)
        ' Mirrors AddInternal: a groupable item deselects every entry GetGroupMembers returns.
        ' Object locks are not consulted here.
        Dim items As List(Of IGroupable)
        If TypeOf item Is IGroupable Then
            items = _Drawing.GetGroupMembers(TryCast(item, IGroupable))
            For Each i As IGroupable In items
                CType(i, ISelectable).IsSelected = False
            Next i
        Else
            item.IsSelected = False
        End If
        RaisePropertyChanged(String.Empty)
    End Sub
#End Region
#Region "Common properties"
    ''' <summary>
    ''' Unlike the properties above, Fill is read from the first selected object that can carry a
    ''' fill (a shape, label or barcode), not only from the first selected object. With an image
    ''' selected before a label, the label's fill is shown. The If chain tests Shape first, so a
    ''' class matching more than one test is treated as a Shape.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property Fill() As Brush
        Get
            ' Length counts across all of FaceupChildren. LongCount cannot be negative, so the
            ' getter's = 0 and the setter's <= 0 are the same test.
            If Length = 0 Then Return Nothing
            Dim item As DrawingObject = CurrentSelection.FirstOrDefault(Function(x) TypeOf x Is Shape OrElse TypeOf x Is Label OrElse TypeOf x Is Barcode)
            If TypeOf item Is Shape Then
                Return CType(item, Shape).Fill
            ElseIf TypeOf item Is Label Then
                Return CType(item, Label).Fill
            ElseIf TypeOf item Is Barcode Then
                Return CType(item, Barcode).Fill
            End If
            Return Nothing
        End Get
        Set(ByVal value As Brush)
            If Length <= 0 Then Return
            ' Images and lines are excluded from the fill query and keep their own values.
            Dim items As IEnumerable(Of DrawingObject) = From x As DrawingObject In CurrentSelection Where TypeOf x Is Shape OrElse TypeOf x Is Label OrElse TypeOf x Is Barcode
            For Each item As DrawingObject In items
                If TypeOf item Is Shape Then
                    CType(item, Shape).Fill = value
                ElseIf TypeOf item Is Label Then
                    CType(item, Label).Fill = value
                ElseIf TypeOf item Is Barcode Then
                    CType(item, Barcode).Fill = value
                End If
            Next item
        End Set
    End Property
    ''' <summary>
    ''' Stroke also covers lines. With only lines and images selected, Stroke reads a line's brush
    ''' while Fill reads Nothing.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property Stroke() As Brush
        Get
            If Length = 0 Then Return Nothing
            Dim item As DrawingObject = CurrentSelection.FirstOrDefault(Function(x) TypeOf x Is Shape OrElse TypeOf x Is Label OrElse TypeOf x Is Barcode OrElse TypeOf x Is Line)
            If TypeOf item Is Shape Then
                Return CType(item, Shape).Stroke
            ElseIf TypeOf item Is Label Then
                Return CType(item, Label).Stroke
            ElseIf TypeOf item Is Barcode Then
                Return CType(item, Barcode).Stroke
            ElseIf TypeOf item Is Line Then
                Return CType(item, Line).Stroke
            End If
            Return Nothing
        End Get
        Set(ByVal value As Brush)
            If Length <= 0 Then Return
            Dim items As IEnumerable(Of DrawingObject) = From x As DrawingObject In CurrentSelection Where TypeOf x Is Shape OrElse TypeOf x Is Label OrElse TypeOf x Is Barcode OrElse TypeOf x Is Line
            For Each item As DrawingObject In items
                If TypeOf item Is Shape Then
                    ' As with Fill, all matching objects are given the brush instance itself: the
                    ' gradient designers edit that brush in place and send the same instance again.
                    CType(item, Shape).Stroke = value
                ElseIf TypeOf item Is Label Then
                    CType(item, Label).Stroke = value
                ElseIf TypeOf item Is Barcode Then
                    CType(item, Barcode).Stroke = value
                ElseIf TypeOf item Is Line Then
                    CType(item, Line).Stroke = value
                End If
            Next item
        End Set
    End Property
#End Region

#Region "Image Select Properties"
    ''' <summary>
    ''' The opacity mask for the selected images.
    ''' </summary>
    <XmlIgnore()>
    <IgnoreDataMember()>
    Public Property OpacityMask() As Brush
        Get
            ' The same first-match lookup as Fill, limited to images; other selected objects are
            ' ignored both when reading and when writing.
            If Length = 0 Then Return Nothing
            Dim Obj As DrawingObject = CurrentSelection.FirstOrDefault(Function(x) TypeOf x Is Image)
            If Obj IsNot Nothing Then
                Return CType(Obj, Image).OpacityMask
            End If
            Return Nothing
        End Get
        Set(ByVal value As Brush)
            If Length <= 0 Then Return
            Dim Objs As IEnumerable(Of DrawingObject) = From x As DrawingObject In CurrentSelection Where TypeOf x Is Image
            For Each Obj As DrawingObject In Objs
                CType(Obj, Image).OpacityMask = value
            Next Obj
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Gives the most derived class that all selected objects share: the exact type for one object,
    ''' or the pairwise result of GetClosestType folded across the objects in order. Every element
    ''' is a DrawingObject, so the walk stops at DrawingObject at the latest; Nothing is returned
    ''' only for an empty selection.
    ''' </summary>
    Public ReadOnly Property Type() As Type
        Get
            If Length = 0 Then Return Nothing
            ' Count and ToArray each run the query again. The single-object shortcut gives the
            ' same answer the loop would.
            If CurrentSelection.Count() = 1 Then Return CurrentSelection.First().GetType()
            Dim Objects As DrawingObject() = CurrentSelection.ToArray()
            Dim closestType As Type = Objects.First().GetType()
            For i As Integer = 1 To Objects.Length - 1
                closestType = GetClosestType(closestType, Objects(i).GetType())
            Next i
            Return closestType
        End Get
    End Property
    ''' <summary>
    ''' Computed again on every read by scanning all of FaceupChildren, so the count is never stale
    ''' but costs a full pass.
    ''' </summary>
    Public ReadOnly Property Length() As Long
        Get
            Return _Drawing.FaceupChildren.LongCount(Function(DObj) DObj.IsSelected)
        End Get
    End Property
    ''' <summary>
    ''' The selected objects that are of type T.
    ''' </summary>
    Public Function GetItemsOfType(Of T)() As IEnumerable(Of T)
        ' OfType both filters and casts, lazily. GetItemsOfType(Of Label)() yields only the
        ' selected labels, evaluated again on each enumeration.
        Return CurrentSelection.OfType(Of T)()
    End Function
    ''' <summary>
    ''' Walks up candidate's chain of base classes until one of them can hold other.
    ''' IsAssignableFrom accepts equal types, so two Label types give Label. For String and Int32,
    ''' String cannot hold an Int32, so the walk moves to Object, which can. Nothing is returned
    ''' only if the chain ends without a match.
    ''' </summary>
    Private Function GetClosestType(ByVal candidate As Type, ByVal other As Type) As Type
        While Not candidate Is Nothing
            If candidate.IsAssignableFrom(other) Then Return candidate
            candidate = candidate.BaseType
        End While
        Return Nothing
    End Function
End Class
