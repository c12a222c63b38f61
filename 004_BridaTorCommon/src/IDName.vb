''' <summary>
''' A capture device: ID is the moniker StartStreaming takes, Name is what the device list shows.
''' </summary>
Public Class IDName
    Public Property ID As String
    Public Property Name As String

    Public Sub New(id As String, name As String)
        Me.ID = id
        Me.Name = name
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
