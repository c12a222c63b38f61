''' <summary>
''' A photo file, captured or picked for a data row.
''' </summary>
<Serializable>
Public Class PhotoItem

    Public Sub New(path As String)
        Me.Path = path
    End Sub

    Public Property Path As String

    Public Overrides Function ToString() As String
        Return Path
    End Function

End Class

''' <summary>
''' The photos of each data row, by slot: slot n-1 is what "[@sys:PHOTO(n)]" shows. Rows are
''' matched by their values (DataRowComparerWithSelectionColumnIgnore), so photos added for a row
''' of one copy of a table are found for the same row of another copy, or after the rows are
''' reloaded.
''' </summary>
Public Class DataRowPhotos

    Private ReadOnly _Rows As New List(Of DataRow)
    Private ReadOnly _Photos As New List(Of List(Of PhotoItem))
    Private ReadOnly _Comparer As New DataRowComparerWithSelectionColumnIgnore

    ''' <summary>
    ''' The row's photo slots, which callers may change; Nothing when the row has none.
    ''' </summary>
    Default Public ReadOnly Property Item(row As DataRow) As List(Of PhotoItem)
        Get
            Dim i As Integer = IndexOf(row)
            Return If(i < 0, Nothing, _Photos(i))
        End Get
    End Property

    ''' <summary>
    ''' Puts photo in slot index of the row, replacing what the slot held, or after the last slot
    ''' when index is -1. Slots skipped on the way stay empty (Nothing).
    ''' </summary>
    Public Sub AddPhotoItem(row As DataRow, photo As PhotoItem, index As Integer)
        Dim photos As List(Of PhotoItem) = Item(row)
        If photos Is Nothing Then
            photos = New List(Of PhotoItem)
            _Rows.Add(row)
            _Photos.Add(photos)
        End If
        If index < 0 Then
            photos.Add(photo)
        Else
            Do While photos.Count <= index
                photos.Add(Nothing)
            Loop
            photos(index) = photo
        End If
    End Sub

    ''' <summary>
    ''' The paths of the row's photo slots, Nothing for an empty slot; an empty array when the row
    ''' has no photos.
    ''' </summary>
    Public Function GetPhotos(row As DataRow) As String()
        Dim photos As List(Of PhotoItem) = Item(row)
        If photos Is Nothing Then Return New String() {}
        Return photos.Select(Function(p) p?.Path).ToArray()
    End Function

    Private Function IndexOf(row As DataRow) As Integer
        For i As Integer = 0 To _Rows.Count - 1
            If _Rows(i) Is row OrElse _Comparer.Equals(_Rows(i), row) Then Return i
        Next
        Return -1
    End Function

End Class
