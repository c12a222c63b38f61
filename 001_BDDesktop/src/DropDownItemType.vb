''' <summary>
''' Where an entry of the expression popup comes from: a function or variable of the expression
''' evaluator, or a column of the active drawing's data source.
''' </summary>
Public Enum DropDownItemType
    SystemFunction
    SystemVariable
    DatabaseVariable
End Enum
