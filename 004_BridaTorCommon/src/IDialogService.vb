''' <summary>
''' Declares dialog operations: the file-dialog methods take a FileFilterType and return a String,
''' or a String array from ShowOpenMulti, while AskTernaryQuestion returns a nullable Boolean so
''' that Nothing can signal a third answer. Optional directory, title and file-name arguments
''' default to empty strings, and ShowMessage's isError defaults to True.
''' </summary>
Public Interface IDialogService
    ReadOnly Property ProductName As String
    ReadOnly Property CompanyName As String

    Function ShowSave(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "", Optional fileName As String = "") As String
    Function ShowOpen(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String
    Function ShowOpenMulti(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String()
    Sub ShowMessage(msg As String, Optional isError As Boolean = True)
    Function AskBooleanQuestion(msg As String) As Boolean
    Function AskTernaryQuestion(msg As String) As Boolean?
    Function PromptInput(prompt As String, title As String) As String
    Function ShowExpressionBindingEditor(prop As String, exp As String) As String
    Sub ShowImagePreview(imgSrc As String)
End Interface
