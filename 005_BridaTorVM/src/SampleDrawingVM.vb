' Fills a DrawingVM with a fixed sample set. It points the data source at a SQLite sample database
' and loads its users table. It then attaches photo files to some rows and keeps others as
' orphans. GetDataCommand must load the table before DataTableSelect wraps it and its rows are
' indexed.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command

Public Class SampleDrawingVM
    Inherits DrawingVM

    Public Sub New()
        MyBase.New()
        ' Picks the first provider whose value contains "sqlite" in any letter case; First throws
        ' if none does.
        Me.DataSource.SelectedProvider = Me.DataSource.Providers.First(Function(p) p.Value.ToLower.Contains("sqlite")).Key
        Me.DataSource.ConnectionString = "data source=C:\Samples\Sample Project\SampleData\sample.db3;FailIfMissing=True"
        Me.DataSource.IsQuery = False
        Me.DataSource.SelectedTable = "users"
        Me.DataSource.GetDataCommand.Execute(True)

        Dim rows As New DataTableSelect(Me.DataSource.Table)
        ' Rows 2 and 3 each get several photos and row 1 gets none. rows(4) needs the table to
        ' hold at least five rows.
        Me._MatchedPhotos.AddPhotoItem(rows(0), New PhotoItem("C:\Samples\SampleImages\Images\03DSCF0003.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(2), New PhotoItem("C:\Samples\SampleImages\Images\27DSCF0027.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(2), New PhotoItem("C:\Samples\SampleImages\Images\05DSCF0005.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(3), New PhotoItem("C:\Samples\SampleImages\Images\06DSCF0006.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(3), New PhotoItem("C:\Samples\SampleImages\Images\07DSCF0007.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(3), New PhotoItem("C:\Samples\SampleImages\Images\08DSCF0008.JPG"), -1)
        Me._MatchedPhotos.AddPhotoItem(rows(4), New PhotoItem("C:\Samples\SampleImages\Images\09DSCF0009.JPG"), -1)
        ' These photos go to the orphan list, matched to no row.
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\18DSCF0018.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\19DSCF0019.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\20DSCF0020.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\21DSCF0021.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\22DSCF0022.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\23DSCF0023.JPG"))
        Me._OrphanPhotos.Add(New PhotoItem("C:\Samples\SampleImages\Images\24DSCF0024.JPG"))
        ' The photos were added through the backing fields, so these notifications tell bindings
        ' that both lists changed.
        Me.RaisePropertyChanged("MatchedPhotos")
        Me.RaisePropertyChanged("OrphanPhotos")
    End Sub

End Class
