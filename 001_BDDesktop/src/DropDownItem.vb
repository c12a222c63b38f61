''' <summary>
''' Holds one autocomplete entry: its kind and the text inserted when picked.
''' </summary>
Public Class DropDownItem

    Public Property Type As DropDownItemType
    Public Property Name As String

End Class
