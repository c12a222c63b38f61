''' <summary>
''' Something the selection can select.
''' </summary>
Public Interface ISelectable
    Property IsSelected As Boolean
End Interface

''' <summary>
''' Something that can belong to a group: ParentID holds the parent member, and IsGroup tells
''' that the object is a group member.
''' </summary>
Public Interface IGroupable
    Property ParentID As Object
    Property IsGroup As Boolean
End Interface

''' <summary>
''' Reads a drawing from a file of another format.
''' </summary>
Public Interface IFileImporter
    Function Import(path As String) As DrawingVM
End Interface
