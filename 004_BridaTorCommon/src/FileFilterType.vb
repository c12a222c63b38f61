''' <summary>
''' Selects the filter passed to the IDialogService open and save methods; AllFiles is the default
''' 0.
''' </summary>
Public Enum FileFilterType
    AllFiles
    Layout
    License
    Badge_and_All
    Images_and_All
    PNG
    Sqlite_and_All
    FlatDataFile_and_All
    Image
    Drawing
    SQLiteDB
    CommaSeparatedData
    AllSupportedPictures
End Enum
