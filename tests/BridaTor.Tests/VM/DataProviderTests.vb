Imports System.Data
Imports System.Data.SQLite
Imports System.IO
Imports BridaTor.VM
Imports Xunit

''' <summary>
''' This class shares the collection with every other class that reads ViewModelLocator.Main's
''' status. Its tests therefore never run in parallel with theirs, so they cannot overwrite each
''' other's StatusIcon.
''' </summary>
<Collection("Main status")>
Public Class SQLiteDBProviderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own database file under a
    ''' fresh name. Each database is seeded with the two rows and the view.
    ''' </summary>
    Private ReadOnly _File As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3")
    Private ReadOnly _ConnString As String
    Private ReadOnly _DB As New SQLiteDBProvider

    ''' <summary>
    ''' Each test relies on this schema. Id is the key column, Name is NOT NULL, and Title allows
    ''' nulls. Only Bo has the title Clerk, so the Clerks view yields one name.
    ''' </summary>
    Public Sub New()
        MainStatus.Install()
        _ConnString = "data source=" & _File
        Using conn As New SQLiteConnection(_ConnString)
            conn.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE People (Id INTEGER PRIMARY KEY, Name TEXT NOT NULL, Title TEXT);" &
                                           "INSERT INTO People VALUES (1, 'Ann', 'Chief'), (2, 'Bo', 'Clerk');" &
                                           "CREATE VIEW Clerks AS SELECT Name FROM People WHERE Title = 'Clerk';", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections can keep the database file open, which would make the delete fail. So
        ' the pools are cleared first.
        SQLiteConnection.ClearAllPools()
        File.Delete(_File)
    End Sub

    <Fact>
    Public Sub ListsViewsThenTables()
        Using conn = _DB.CreateDbConnection("System.Data.SQLite", _ConnString)
            conn.Open()
            Dim names = _DB.GetAllTablesAndViews("System.Data.SQLite", conn)
            ' The Boolean in each tuple tells a table (True) from a view (False). The expected
            ' order puts the view Clerks ahead of the table People.
            Assert.Equal({Tuple.Create("Clerks", False), Tuple.Create("People", True)}, names)
        End Using
    End Sub

    <Fact>
    Public Sub SchemaMarksTheKeyColumn()
        ' A bare table name is accepted as the query. The columns come back in their declared
        ' order, and the schema carries the key and nullability flags.
        Dim schema = _DB.GetQuerySchema("System.Data.SQLite", _ConnString, "People")
        Assert.Equal({"Id", "Name", "Title"}, schema.Select(Function(c) c.Name))
        Assert.Equal({True, False, False}, schema.Select(Function(c) c.IsPrimaryKey))
        Assert.False(schema.Single(Function(c) c.Name = "Name").Nullable)
    End Sub

    <Fact>
    Public Sub QueriesTablesAndSelects()
        ' A bare table name loads the whole table and also sets PrimaryKey from the key column.
        ' Full SELECT text is run as written.
        Dim all = _DB.ExecuteQuery("System.Data.SQLite", _ConnString, "People")
        Assert.Equal(2, all.Rows.Count)
        Assert.Equal("Id", all.PrimaryKey.Single().ColumnName)
        Dim one = _DB.ExecuteQuery("System.Data.SQLite", _ConnString, "SELECT Name FROM People WHERE Id = 2")
        Assert.Equal("Bo", one.Rows(0)("Name"))
        ' An unknown table gives Nothing rather than an exception. The failure shows up only as an
        ' error icon on the Main status that MainStatus.Install put in place.
        Assert.Null(_DB.ExecuteQuery("System.Data.SQLite", _ConnString, "NoSuchTable"))
        Assert.Equal(StatusIcon.Error, ViewModelLocator.Main.StatusIcon)
    End Sub

    ' The data source pane's Save Changes: an edited cell reaches its row by key. (A cell edited in
    ' the pane's table tells the drawing, which needs WPF, so the row is edited before the pane
    ' takes the table.)
    <Fact>
    Public Sub DataSourceWritesEditedRowsBackByKey()
        ' System.Data.SQLite reads an INTEGER column as Int64, so the key has to be given as a
        ' Long for Rows.Find to match row 2.
        Dim table As New DataTableSelect(_DB.ExecuteQuery("System.Data.SQLite", _ConnString, "People"))
        table.Rows.Find(2L)("Title") = "Boss"
        ' The update needs the provider, the table name, the connection string and the edited
        ' table all set before the command runs.
        Dim ds As New DataSource With {.SelectedProvider = "System.Data.SQLite", .SelectedTable = "People", .ConnectionString = _ConnString, .Table = table}

        ds.UpdateDataSourceCommand.Execute(Nothing)

        ' The reread follows Execute straight away, so this assertion relies on the command having
        ' written the change before it returns. Ann's row is untouched.
        Dim reread = _DB.ExecuteQuery("System.Data.SQLite", _ConnString, "SELECT Id, Title FROM People ORDER BY Id")
        Assert.Equal({"Chief", "Boss"}, reread.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Title"))))
    End Sub

    ' The data source pane's job: list the tables and views, then load rows by a query. (Editing a
    ' row reaches the drawing, which needs WPF.)
    <Fact>
    Public Sub DataSourceListsAndLoadsThroughItsCommands()
        Dim ds As New DataSource With {.SelectedProvider = "System.Data.SQLite", .ConnectionString = _ConnString}
        ' Tables holds (name, is-table) tuples. Only the names are compared here.
        ds.RefreshTablesCommand.Execute(Nothing)
        Assert.Equal({"Clerks", "People"}, ds.Tables.Select(Function(t) t.Item1))

        ' With IsQuery set, GetDataCommand runs the Query text. ColumnNames then lists the columns
        ' of the result.
        ds.IsQuery = True
        ds.Query = "SELECT * FROM People"
        ds.GetDataCommand.Execute(Nothing)
        Assert.Equal(2, ds.Table.Rows.Count)
        Assert.Equal({"Id", "Name", "Title"}, ds.ColumnNames)
    End Sub

    ' Picking a table starts an async load, which first releases the rows on show: a table whose
    ' schema cannot be read must not leave those released rows bound.
    <Fact>
    Public Sub UnreadableTableLeavesNoReleasedRowsBound()
        Dim ds As New DataSource With {.SelectedProvider = "System.Data.SQLite", .ConnectionString = _ConnString}
        ds.SelectedTable = "NoSuchTable"
        Assert.Null(ds.Table)
    End Sub
End Class

''' <summary>
''' Provider failures report to the Main status as well, so this class joins the same collection.
''' </summary>
<Collection("Main status")>
Public Class DelimitedFileDBProviderTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file. Each test writes the contents it needs before
    ''' reading.
    ''' </summary>
    Private ReadOnly _File As String = Path.GetTempFileName()

    Public Sub New()
        MainStatus.Install()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_File)
    End Sub

    <Fact>
    Public Sub ReadsCsvWithHeadersAndFilters()
        ' The second data row quotes a value that contains the delimiter. This checks that a
        ' quoted comma stays inside its field.
        File.WriteAllText(_File, "Id,Name" & vbCrLf & "1,Ann" & vbCrLf & "2,""Bo, Jr""" & vbCrLf)
        Dim db As New DelimitedFileDBProvider With {.TextFileHasHeaders = True}

        Dim dt = db.ExecuteQuery("CSV File", "data source=" & _File, "")
        Assert.Equal({"Id", "Name"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal("Bo, Jr", dt.Rows(1)("Name"))

        ' The connection string may be either "data source=path" or a bare path. The third
        ' argument filters rows, as "Name = 'Ann'" leaves one row, and an empty filter keeps them
        ' all.
        Assert.Equal(1, db.ExecuteQuery("CSV File", _File, "Name = 'Ann'").Rows.Count)
        Assert.Equal({"Id", "Name"}, db.GetQuerySchema("CSV File", _File, "").Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub ReadsAndWritesBackTabFileWithoutHeaders()
        File.WriteAllText(_File, "1" & vbTab & "Ann" & vbCrLf & "2" & vbTab & "Bo" & vbCrLf)
        Dim db As New DelimitedFileDBProvider With {.TextFileHasHeaders = False}

        Dim dt = db.ExecuteQuery("Tab-delimited File", _File, "")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(2, db.GetQuerySchema("Tab-delimited File", _File, "").Count)
        ' Without a header line the columns are reached by index.
        dt.Rows(1)(1) = "Cy"

        Assert.True(db.ExecuteUpdate("Tab-delimited File", _File, dt, ""))
        ' The file is rewritten with the same tab delimiter. No header line is added, because none
        ' was read.
        Assert.Equal({"1" & vbTab & "Ann", "2" & vbTab & "Cy"}, File.ReadAllLines(_File))
    End Sub

    <Fact>
    Public Sub WritesBackCsvWithItsHeaderLine()
        File.WriteAllText(_File, "Id,Name" & vbCrLf & "1,Ann" & vbCrLf)
        Dim db As New DelimitedFileDBProvider With {.TextFileHasHeaders = True}
        Dim dt = db.ExecuteQuery("CSV File", _File, "")
        dt.Rows(0)("Name") = "An, N"

        Assert.True(db.ExecuteUpdate("CSV File", _File, dt, ""))
        ' The header line is written back, and a value containing a comma is quoted on write.
        Assert.Equal({"Id,Name", "1,""An, N"""}, File.ReadAllLines(_File))
    End Sub

    <Fact>
    Public Sub MissingFileGivesNothing()
        Dim db As New DelimitedFileDBProvider With {.TextFileHasHeaders = True}
        ' The file is deleted before the calls so that both find it missing. Both return Nothing
        ' instead of throwing. Dispose's later File.Delete does not throw on a missing file.
        File.Delete(_File)
        Assert.Null(db.ExecuteQuery("CSV File", _File, ""))
        Assert.Null(db.GetQuerySchema("CSV File", _File, ""))
    End Sub
End Class
