''' <summary>
''' Enumerates kinds of application messages. The values are implicit and count up from zero in
''' declaration order, so inserting or reordering a member shifts the number of every member after
''' it.
''' </summary>
Public Enum ApplicationMessageType
    StatusMessage
    UnitChanged
    DrawingFlipped1
    DrawingFlipped2
    LoadLayout
    SaveLayout
    ShowNewDrawingDialog
    DrawingClosed
    ActiveDrawingChanged
    ToolboxItemSelected
    ToolboxItemUnselected
    ToolboxItemDoubleClicked
    DataSourceTableChanging
    PrintDrawing
    PrintPreviewDrawing
    PrintDrawingWithConfig
    DesignerSurfaceMouseDown
    ExportToBitmap
    AppRegistered
    DataSourceTableChanged
End Enum
