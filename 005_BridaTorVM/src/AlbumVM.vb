Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight.Command

''' <summary>
''' The album pane: the active drawing baked once for every data row selected for printing.
''' RefreshCommand rebuilds Items.
''' </summary>
Public Class AlbumVM
    Inherits ToolVM

    Public Const ToolContentId As String = "AlbumTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Album")
        ContentId = ToolContentId
        RefreshCommand = New RelayCommand(AddressOf Refresh_Executed, AddressOf Refresh_CanExecute)
    End Sub

    Public Property RefreshCommand As RelayCommand

    Public ReadOnly Property Items As New ObservableCollection(Of ReadonlyDrawingVM)

    ''' <summary>
    ''' Enabled only with an active drawing whose data source has a table with at least one selected
    ''' row.
    ''' </summary>
    Private Function Refresh_CanExecute() As Boolean
        Return _Drawing IsNot Nothing AndAlso _Drawing.DataSource?.Table IsNot Nothing AndAlso Not _Drawing.DataSource.Table.IsSelectionEmpty
    End Function

    Private Sub Refresh_Executed()
        ' Items is cleared before the check, so running Refresh when nothing is selected still
        ' empties the album.
        Items.Clear()
        If Not Refresh_CanExecute() Then Return
        For Each row In _Drawing.DataSource.Table.SelectedRows
            ' Each row is baked with the photos matched to that row, in the order SelectedRows
            ' yields them.
            Items.Add(DrawingBaker.Bake(_Drawing, row, _Drawing.MatchedPhotos.GetPhotos(row)))
        Next
    End Sub

    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        ' A new drawing empties the album without rebaking it. The CanExecute notice lets the
        ' refresh button follow the new drawing's state.
        Items.Clear()
        RefreshCommand.RaiseCanExecuteChanged()
    End Sub
End Class
