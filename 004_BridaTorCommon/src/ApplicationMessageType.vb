''' <summary>
''' Lists the kinds of application messages, covering status, drawing, layout, printing,
''' data-source, toolbox and panning events. Members have no explicit values, so each one's number
''' is its declaration position starting at 0, and inserting or reordering members shifts every
''' later number.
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
    LiveDataChanged
    Flipping
    UpdateStatus
    UpdateStatusBar
    RedrawRuler
    RegistrationChanged
    PrintPreview
    PrintDrawingWithPageSettings
    NewLayout
    NewTemplate
    SettingsChanged
    SaveAsImage
    DataSourceChanged
    ClosingProgram
    CancelDrawing
    SelectedDrawingObjectChanged
    SelectedToolChanged
    AddObject
    Pan
    EndPan
End Enum
