''' <summary>
''' The user operation in progress on a drawing object. Flags, so the pivot axes can be combined.
''' </summary>
<Flags>
Public Enum ManipulationModes
    None = 0
    Translate = 1
    Scale = 2
    Rotate = 4
    PivotX = 8
    PivotY = 16
    ''' <summary>The name the designer's line drag uses for a move.</summary>
    Translating = Translate
    ''' <summary>A pivot drag moves both axes.</summary>
    PivotEditing = PivotX Or PivotY
End Enum

''' <summary>
''' The views cast this to ZXing.BarcodeFormat, so it carries that enum's names and values.
''' </summary>
Public Enum BarcodeType
    AZTEC = 1
    CODABAR = 2
    CODE_39 = 4
    CODE_93 = 8
    CODE_128 = 16
    DATA_MATRIX = 32
    EAN_8 = 64
    EAN_13 = 128
    ITF = 256
    MAXICODE = 512
    PDF_417 = 1024
    QR_CODE = 2048
    RSS_14 = 4096
    RSS_EXPANDED = 8192
    UPC_A = 16384
    UPC_E = 32768
    UPC_EAN_EXTENSION = 65536
    MSI = 131072
    PLESSEY = 262144
    IMB = 524288
    PHARMA_CODE = 1048576
End Enum

''' <summary>
''' Names that TextDecorationCollectionConverter reads; None is no decoration.
''' </summary>
Public Enum TextDecorationType
    None
    Underline
    Strikethrough
    OverLine
    Baseline
End Enum

''' <summary>
''' The outlines a Symbol can draw.
''' </summary>
Public Enum SymbolType
    Five_point_star
    Diamond
    Announcement
    RightAngledTriangle
End Enum

''' <summary>
''' The editor a live print value is shown with. Text, Date and List are the names the
''' designer's template selector uses.
''' </summary>
Public Enum EditableValueType
    TextBox
    CheckBox
    DatePicker
    Dropdown
    Image
    Text = TextBox
    [Date] = DatePicker
    List = Dropdown
End Enum

Public Enum StatusIcon
    None
    Message
    [Error]
End Enum

''' <summary>
''' The measuring unit: 96 device-independent units per inch, 37.795 per centimetre.
''' </summary>
Public Enum Unit
    Inch
    Centimeter
End Enum
