''' <summary>
''' A saved pane layout file, named like "Name.Layout.xml". IsUser tells a layout the user
''' saved from one that ships with the program.
''' </summary>
Public Class ApplicationLayout
    Public ReadOnly Property Path As String
    Public ReadOnly Property IsUser As Boolean

    Public Sub New(layoutPath As String, isUser As Boolean)
        Path = layoutPath
        Me.IsUser = isUser
    End Sub

    ''' <summary>
    ''' The file name without ".Layout.xml": "C:\x\Wide.Layout.xml" gives "Wide".
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(Path))
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
