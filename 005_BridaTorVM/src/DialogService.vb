Imports System.Windows.Forms, System.Windows

''' <summary>
''' Interface to provide required dialog services
''' </summary>
Public Interface IDialogService

    ''' <summary>
    ''' AssemblyProductAttribute value
    ''' </summary>
    ReadOnly Property ProductName As String
    ReadOnly Property CompanyName As String

    ''' <summary>
    ''' Show save file dialog
    ''' </summary>
    ''' <param name="initDir">Initial directory, if any. Default is use last if same filter, or current directory</param>
    ''' <param name="title">Dialog title. Default is "Save As"</param>    
    ''' <returns>Selected filename, if any, else empty string or null</returns>
    Function ShowSave(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "", Optional fileName As String = "") As String

    ''' <summary>
    ''' Show open file dialog
    ''' </summary>
    ''' <param name="initDir">Initial directory, if any. Default is use last if same filter, or current directory</param>
    ''' <param name="title">Dialog title</param>    
    ''' <returns>Selected filename, if any, else empty string or null</returns>
    Function ShowOpen(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String

    ''' <summary>
    ''' Show open file dialog
    ''' </summary>
    ''' <param name="initDir">Initial directory, if any. Default is use last if same filter, or current directory</param>
    ''' <param name="title">Dialog title</param>    
    ''' <returns>Selected filename(s), if any, else empty string or null</returns>
    Function ShowOpenMulti(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String()

    ''' <summary>
    ''' Show error message
    ''' </summary>
    ''' <param name="msg">Message to display</param>
    ''' <returns>Button press result</returns>
    Function ShowMessage(msg As String, Optional isError As Boolean = True, Optional buttons As MessageBoxButton = MessageBoxButton.OK) As MessageBoxResult

    ''' <summary>
    ''' Asks a question with Yes and No buttons unless others are passed; the caller checks the
    ''' returned result.
    ''' </summary>
    Function AskQuestion(msg As String, Optional buttons As MessageBoxButton = MessageBoxButton.YesNo) As MessageBoxResult

    ''' <summary>
    ''' Shows prompt in a dialog titled title and returns the entered text.
    ''' </summary>
    Function PromptInput(prompt As String, title As String) As String

    ''' <summary>
    ''' Edits expression exp bound to the property named prop and returns the resulting expression.
    ''' </summary>
    Function ShowExpressionBindingEditor(prop As String, exp As String) As String

End Interface

''' <summary>
''' Picks the filter for ShowSave, ShowOpen and ShowOpenMulti. AllFiles is 0, so an unset value
''' means all files; later members number on in order, so inserting one shifts the rest.
''' </summary>
Public Enum FileFilterType
    AllFiles = 0
    Layout
    License
    Badge_and_All
    Images_and_All
    PNG
    Sqlite_and_All
    FlatDataFile_and_All
End Enum
