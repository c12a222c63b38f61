Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports BridaTor.VM
Imports Xunit

Public Class TemplatesTests

    ' The program starts its first drawing from the default template, whatever folder it was
    ' started from.
    <Fact>
    Public Sub ShippedFileGivesTheIdOneCardFromAnyFolder()
        ' The current directory is moved to the temp folder to show that the template file is not
        ' looked up relative to it. It is restored in Finally because other tests share the
        ' process.
        Dim folder = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            Dim id1 = New NewDrawingWindowVM().DefaultTemplate
            ' Label sizes are held in inches, so multiplying by 25.4 gives millimetres: 85.6 by
            ' 53.98.
            Assert.Equal(85.6, id1.LabelWidth * 25.4, 2)
            Assert.Equal(53.98, id1.LabelHeight * 25.4, 2)
            Assert.True(id1.System)
        Finally
            Environment.CurrentDirectory = folder
        End Try
    End Sub

    <Fact>
    Public Sub SaveAndLoadRoundTripInAnyCulture()
        Dim file As String = Path.GetTempFileName()
        Dim culture = Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma. The round trip checks that values such as 0.5 and
        ' 8.27 survive, along with a name holding quotes and a description holding a comma.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim t As New dsTemplates.TemplateDataTable
            t.AddTemplateRow("A4 ""2x5""", 0.5, 0.25, 1.0, 1.0, 3.75, 3.0, 5, 2, False, 8.27, 11.69, "sheet, white")
            t.AddTemplateRow("Gone", 0, 0, 0, 0, 1, 1, 1, 1, False, 1, 1, "")
            t.AcceptChanges()
            ' The row is deleted after AcceptChanges, so it is in the Deleted state. The Single
            ' call below shows that it is not saved.
            t.Rows(1).Delete()
            t.SaveAsCSV(file)

            Dim back As New dsTemplates.TemplateDataTable
            back.LoadCSV(file)
            Assert.Equal(t.Rows(0).ItemArray, back.Single().ItemArray)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            IO.File.Delete(file)
        End Try
    End Sub

    ' The window's list may be sorted: editing the selected template must keep that template
    ' selected.
    <Fact>
    Public Sub EditedTemplateStaysSelectedInASortedList()
        Dim vm As New NewDrawingWindowVM()
        vm.Templates.AddTemplateRow("A", 0, 0, 0, 0, 1, 1, 1, 1, False, 1, 1, "")
        vm.Templates.AddTemplateRow("B", 0, 0, 0, 0, 1, 1, 1, 1, False, 1, 1, "")
        ' Sorting by Name descending puts B ahead of A, so the selected template's position in the
        ' view differs from its row order.
        vm.Templates.DefaultView.Sort = "Name DESC"
        Dim a = vm.Templates.DefaultView.Cast(Of DataRowView)().Single(Function(v) CStr(v("Name")) = "A")
        vm.SelectedTemplate = a

        CType(a.Row, dsTemplates.TemplateRow).Rows = 4
        ' The rows are compared rather than the row views, because the selected view object may be
        ' replaced after the edit.
        Assert.Same(a.Row, vm.SelectedTemplate.Row)
    End Sub

    <Fact>
    Public Sub RaisesTemplateRowChanged()
        Dim t As New dsTemplates.TemplateDataTable
        Dim events As New List(Of dsTemplates.TemplateRowChangeEvent)
        AddHandler t.TemplateRowChanged, Sub(s, e) events.Add(e)
        Dim r = t.AddTemplateRow("X", 0, 0, 0, 0, 1, 1, 1, 1, False, 1, 1, "")
        r.Rows = 3
        ' Adding a row raises Add, and setting one column raises Change, once each.
        Assert.Equal({DataRowAction.Add, DataRowAction.Change}, events.Select(Function(e) e.Action).ToArray())
        Assert.Same(r, events(1).Row)
    End Sub
End Class

Public Class DataRowPhotosTests

    <Fact>
    Public Sub SlotsFollowPhotoNumbersAndRowValues()
        Dim source As New DataTable()
        source.Columns.Add("Name", GetType(String))
        source.Rows.Add("Ann")
        source.Rows.Add("Bo")
        ' There are two separate DataTableSelects over the same rows. A mapping added on copy's
        ' row is found through shown's row, so the lookup goes by row content rather than row
        ' object.
        Dim shown As New DataTableSelect(source)
        Dim copy As New DataTableSelect(source)
        Dim photos As New DataRowPhotos

        ' A slot of -1 appends after the highest slot, and a number places the photo at that slot.
        ' The trace: a goes to 0, c to 2 (leaving 1 empty), b is appended at 3, and z replaces a
        ' at 0, giving {z, Nothing, c, b}.
        photos.AddPhotoItem(copy(0), New PhotoItem("a.jpg"), -1)
        photos.AddPhotoItem(copy(0), New PhotoItem("c.jpg"), 2)
        photos.AddPhotoItem(copy(0), New PhotoItem("b.jpg"), -1)
        photos.AddPhotoItem(copy(0), New PhotoItem("z.jpg"), 0)

        Assert.Equal({"z.jpg", Nothing, "c.jpg", "b.jpg"}, photos.GetPhotos(shown(0)))
        ' A row with no photos gives an empty list from GetPhotos but Nothing from the indexer.
        Assert.Empty(photos.GetPhotos(shown(1)))
        Assert.Null(photos(shown(1)))
    End Sub

    ' A drawing file keeps each mapping as the row's XML and its photo paths; read back against
    ' the loaded table, the row must find its photos again.
    <Fact>
    Public Sub MappingsSurviveTheSavedRowFormat()
        Dim source As New DataTable()
        source.Columns.Add("Name", GetType(String))
        source.Columns.Add("Age", GetType(Integer))
        source.Rows.Add("Ann", 30)
        source.Rows.Add("Bo", 40)
        Dim shown As New DataTableSelect(source)
        Dim photos As New DataRowPhotos

        Dim saved As String = General.ExportToXMLString(shown(1))
        ' The row rebuilt from the saved XML is matched to shown(1) by its Name and Age values, so
        ' the photo lands on Bo and not on Ann.
        photos.AddPhotoItem(General.ImportRowFromXMLString(shown, saved), New PhotoItem("bo.jpg"), -1)

        Assert.Equal({"bo.jpg"}, photos.GetPhotos(shown(1)))
        Assert.Empty(photos.GetPhotos(shown(0)))
    End Sub
End Class

Public Class UndoHistoryTests

    ''' <summary>
    ''' Clone copies the byte array, so a state stored in the history does not share its data with
    ''' the pushed snapshot.
    ''' </summary>
    Private Class Snapshot
        Implements ICloneable
        Public Data As Byte()
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New Snapshot With {.Data = CType(Data.Clone(), Byte())}
        End Function
    End Class

    <Fact>
    Public Sub UndoRedoCompressedStatesWithinBounds()
        Dim history As New UndoRedoObservableCollection(Of Snapshot)
        ' Ten thousand repeated characters compress to well under 1000 bytes. That shows each
        ' state is stored zipped.
        For Each s In {"A", "B", New String("C"c, 10000)}
            history.Push(New Snapshot With {.Data = Compression.Zip(s)})
        Next
        Assert.True(history(2).Data.Length < 1000)

        ' Each Undo steps back one state and returns it: from C to B, then to A. At the first
        ' state CanUndo is False and Undo gives Nothing.
        Assert.Equal("B", Compression.Unzip(history.Undo().Data))
        Assert.Equal("A", Compression.Unzip(history.Undo().Data))
        Assert.False(history.CanUndo)
        Assert.Null(history.Undo())
        Assert.Equal("B", Compression.Unzip(history.Redo().Data))

        ' Pushing while B is current drops the redo state C, so the history becomes A, B, D and
        ' CanRedo turns False.
        history.Push(New Snapshot With {.Data = Compression.Zip("D")})
        Assert.Equal({"A", "B", "D"}, history.Select(Function(h) Compression.Unzip(h.Data)))
        Assert.False(history.CanRedo)
        ' With three states, 3 equals Count and -2 lies below it. Both throw.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() history.CurrentIndex = 3)
        Assert.Throws(Of IndexOutOfRangeException)(Sub() history.CurrentIndex = -2)
    End Sub

    ' A command made without an undo guard can always be undone.
    <Fact>
    Public Sub CommandWithoutUndoGuardCanBeUndone()
        Dim undone As Boolean
        Dim command As New UndoableCommand(Sub()
                                           End Sub, Sub() undone = True)
        Assert.True(command.CanUnexecute(Nothing))
        command.Unexecute(Nothing)
        Assert.True(undone)
    End Sub
End Class
