' Reads and writes databases through ADO.NET provider factories chosen by invariant provider name,
' so one class serves ODBC, OLE DB, Oracle, SQL Server, SQL Server CE and SQLite. Most methods
' build and open their own connection through CreateDbConnection; GetAllTablesAndViews instead
' takes a connection from the caller and opens it if it is not open. ExecuteQuery and
' GetQuerySchema turn a bare table name into SELECT * FROM that bracketed name, then fill a
' DataTable or only its schema, while ExecuteUpdate writes modified rows back by key. Errors in
' queries and schema reads go to the main view model's status line, and the method returns Nothing
' instead of throwing.
Imports System.Data.Common
Imports System.Text
Public Class GenericDBProvider
    Inherits DBProviderBase


    ''' <summary>
    ''' Returns Nothing both when no connection could be built and when any step throws, so callers
    ''' cannot tell the two apart; a success resets the status line to its default.
    ''' </summary>
    Public Overrides Function ExecuteQuery(provider As String, connString As String, ByVal query As String) As DataTable
        Try
            Using Conn = CreateDbConnection(provider, connString)
                If (Conn Is Nothing) Then
                    Return Nothing
                End If
                Conn.Open()

                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(provider)

                Using cmd As DbCommand = factory.CreateCommand()

                    ' The test is a case-insensitive substring match on "SELECT " with its
                    ' trailing space, so "Orders" becomes SELECT * FROM plus the bracketed name,
                    ' while any text containing that word anywhere is run unchanged.
                    If (Not query.ToUpper.Contains("SELECT ")) Then
                        query = "SELECT * FROM " & BracketedName(query)
                    End If

                    cmd.CommandText = query.Trim()
                    cmd.Connection = Conn

                    Dim objAdp As DbDataAdapter = factory.CreateDataAdapter() 'Provider specific class
                    ' AddWithKey makes Fill also load key and constraint information, so the
                    ' returned table's PrimaryKey is set when the source exposes keys;
                    ' ExecuteUpdate needs that to build its WHERE clause.
                    objAdp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    objAdp.SelectCommand = cmd

                    Dim dt As DataTable = New DataTable()
                    objAdp.Fill(dt)
                    Conn.Close()
                    ViewModelLocator.Main.NotifyStatusDefault()
                    Return dt
                End Using
            End Using

        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The connection is only created and given its string, not opened. Nothing is returned when
    ''' connectionString is Nothing or when the factory lookup or creation throws, for example for
    ''' an unregistered provider name; that error is only written to the console.
    ''' </summary>
    Public Overrides Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection
        Dim conn As DbConnection = Nothing

        If Not connectionString Is Nothing Then
            Try
                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(providerName)
                conn = factory.CreateConnection()
                conn.ConnectionString = connectionString
            Catch ex As Exception
                If Not conn Is Nothing Then
                    conn = Nothing
                End If

                Console.WriteLine(ex.Message)
            End Try
        End If
        Return conn
    End Function

    ''' <summary>
    ''' Each tuple pairs a name with True for a table and False for a view. Ordering by Item2 puts
    ''' False first, so views come before tables, and each group is sorted by name. Nothing is
    ''' returned when opening fails or the provider is not listed.
    ''' </summary>
    Public Overloads Overrides Function GetAllTablesAndViews(provider As String, conn As DbConnection) As Tuple(Of String, Boolean)()


        If conn.State <> ConnectionState.Open Then
            Try
                conn.Open()
                ViewModelLocator.Main.NotifyStatusDefault()
            Catch ex As Exception
                ViewModelLocator.Main.NotifyStatusUpdate("The following error occurred while trying to get list of tables and view: " & ex.Message, 0, StatusIcon.Error)
                Return Nothing
            End Try
        End If

        Select Case provider

            Case "System.Data.Odbc"

                ' The column argument names several schema columns joined by a dot, and it differs
                ' per provider because each exposes owner and object names under its own column
                ' names, such as TABLE_SCHEM here and OWNER and VIEW_NAME for Oracle.
                Dim arrTables = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "TABLE_SCHEM.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))
                Dim arrViews = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "TABLE_SCHEM.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, False))

                Return arrTables.Concat(arrViews).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.OleDb"

                Dim arrTables = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))
                Dim arrViews = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, False))

                Return arrTables.Concat(arrViews).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.OracleClient"
                Dim arrTables = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "OWNER.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))
                Dim arrViews = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "OWNER.VIEW_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, False))

                Return arrTables.Concat(arrViews).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.SqlClient"
                Dim arrTables = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))
                Dim arrViews = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, False))

                Return arrTables.Concat(arrViews).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.SqlServerCe.4.0"
                ' This branch lists only tables, through the lowercase table_name schema column,
                ' so no views are returned for this provider.
                Dim arrTables = DataTableColumnAsArray(Of String)(conn.GetSchema("Tables"), "table_name").Select(Function(x) New Tuple(Of String, Boolean)(x, True))

                Return arrTables.OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.SqlServerCe.3.5"
                ' ExecuteQuery opens a separate connection from the same connection string, so the
                ' passed connection contributes only its ConnectionString here. A failed query has
                ' already been reported there, and Nothing is passed on.
                Dim dt = ExecuteQuery(provider, conn.ConnectionString, "SELECT * FROM Information_Schema.Tables")
                If dt Is Nothing Then Return Nothing
                Dim arrTables = DataTableColumnAsArray(Of String)(dt, "TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))

                Return arrTables.OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case "System.Data.SQLite"


                Dim arrTables = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, True))
                Dim arrViews = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) New Tuple(Of String, Boolean)(x, False))

                Return arrTables.Concat(arrViews).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray

            Case Else
                ' Unknown providers are reported through a dialog, not the status line.
                ViewModelLocator.DlgService.ShowMessage("Invalid Provider selected.", True)
                Return Nothing
        End Select


    End Function

    ''' <summary>
    ''' Builds the same command as ExecuteQuery but calls FillSchema, so only column metadata is
    ''' read and no rows. Each column becomes one row holding its name, .NET type name, MaxLength,
    ''' nullability and whether it is part of the primary key.
    ''' </summary>
    Public Overrides Function GetQuerySchema(provider As String, connString As String, query As String) As dsImport.QuerySchemaDataTable
        Try
            Using Cnn = CreateDbConnection(provider, connString)
                If (Cnn Is Nothing) Then
                    Return Nothing
                End If
                Cnn.Open()

                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(provider)

                Using cmd As DbCommand = factory.CreateCommand()
                    If (Not query.ToUpper.Contains("SELECT ")) Then
                        query = "SELECT * FROM " & BracketedName(query)
                    End If

                    cmd.CommandText = query.Trim()
                    cmd.Connection = Cnn

                    Dim dt As New DataTable
                    Dim objAdp As DbDataAdapter = factory.CreateDataAdapter()

                    'Configure the MissingSchemaAction attribute as follows:
                    objAdp.SelectCommand = cmd
                    objAdp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' SchemaType.Source keeps column names as the data source returns them,
                    ' without applying table mappings.
                    objAdp.FillSchema(dt, SchemaType.Source)

                    Cnn.Close()
                    Dim retval = New dsImport.QuerySchemaDataTable
                    For idx As Integer = 0 To dt.Columns.Count - 1
                        ' MaxLength stays -1 for columns the source gives no length limit, such as
                        ' numeric types.
                        retval.AddQuerySchemaRow(dt.Columns(idx).ColumnName, dt.Columns(idx).DataType.ToString, dt.Columns(idx).MaxLength, dt.Columns(idx).AllowDBNull, dt.PrimaryKey.Contains(dt.Columns(idx)))
                    Next

                    ViewModelLocator.Main.NotifyStatusDefault()
                    Return retval
                End Using
            End Using

        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Only rows in the Modified state are written; added and deleted rows are skipped. Any
    ''' exception gives False with no message shown.
    ''' </summary>
    Public Overrides Function ExecuteUpdate(provider As String, connString As String, dataTable As DataTable, TableName As String) As Boolean

        ' Without key columns there is nothing to put in the WHERE clause that would pick out a
        ' single row.
        If dataTable.PrimaryKey Is Nothing OrElse dataTable.PrimaryKey.Length = 0 Then
            ViewModelLocator.DlgService.ShowMessage("This table does not contain key columns information and therefore cannot be updated.", True)
            Return False
        End If

        Dim bRetVal As Boolean = False

        Try
            ' Key columns are left out of SET and used only in WHERE. Names are bracketed as in the
            ' select, and parameters are named by column position. With Id as key and columns
            ' Name and Title, this builds "UPDATE [T] SET [Name] = @p1,[Title] = @p2 WHERE [Id] =
            ' @p0".
            Dim colsWithoutPK = dataTable.Columns.Cast(Of DataColumn)().Where(Function(c) dataTable.PrimaryKey.Contains(c) = False)
            Dim colsForSetClause = String.Join(",", colsWithoutPK.Select(Function(c) "[" & c.ColumnName & "]"))
            Dim paramList = String.Join(",", colsWithoutPK.Select(Function(c) String.Format("@p{0}", c.Ordinal)))


            Dim sb As New StringBuilder
            sb.Append("UPDATE " & BracketedName(TableName) & " SET ")

            ' Both joined lists come from the same column sequence in the same order, so index i
            ' pairs each column with its own parameter.
            Dim cols = colsForSetClause.Split(","c)
            Dim params = paramList.Split(","c)

            For i As Integer = 0 To cols.Length - 1
                sb.Append(cols(i) & " = " & params(i) & ",")
            Next


            Dim sql As String = sb.ToString.TrimEnd(","c)
            sql &= " WHERE "

            For Each column In dataTable.PrimaryKey
                sql &= "[" & column.ColumnName & "] = " & String.Format("@p{0}", column.Ordinal) & " AND "
            Next

            ' With keys A at ordinal 0 and B at ordinal 1, the loop leaves "[A] = @p0 AND [B] =
            ' @p1 AND ", and the last five characters are cut off.
            If sql.EndsWith(" AND ") Then
                sql = sql.Remove(sql.Length - 5, 5)
            End If

            Using Conn = CreateDbConnection(provider, connString)
                If (Conn Is Nothing) Then
                    Return False
                End If
                Conn.Open()

                Dim factory = DbProviderFactories.GetFactory(provider)
                Using cmd = factory.CreateCommand()
                    cmd.Connection = Conn
                    cmd.CommandText = sql

                    For Each row As DataRow In dataTable.Rows
                        If row.RowState = DataRowState.Modified Then

                            ' Parameters are rebuilt for every row, one per column including keys,
                            ' each named by ordinal, so a single set fills both the SET and the
                            ' WHERE placeholders. row(c) reads the current version of each value,
                            ' so the WHERE clause matches on the current key values.
                            cmd.Parameters.Clear()

                            For Each c As DataColumn In dataTable.Columns
                                Dim newParam = factory.CreateParameter()
                                newParam.ParameterName = "@p" & c.Ordinal
                                newParam.Value = row(c)
                                cmd.Parameters.Add(newParam)
                            Next


                            ' Each execution overwrites bRetVal, so the result reflects only the
                            ' last modified row: True when that row's UPDATE affected at least one
                            ' record. With no modified rows it stays False.
                            bRetVal = cmd.ExecuteNonQuery() > 0

                        End If
                    Next


                End Using
            End Using
        Catch ex As Exception
            bRetVal = False
        End Try
        Return bRetVal

    End Function


    ''' <summary>
    ''' The array is sized to the row count, so an empty table gives a zero-length array. Each value
    ''' is read with Field(Of T), which returns Nothing for DBNull when T is a reference type such
    ''' as String.
    ''' </summary>
    Private Shared Function DataTableColumnAsArray(Of T)(dt As DataTable, colName As String) As T()
        Dim arr(dt.Rows.Count - 1) As T
        If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then

            For i As Integer = 0 To dt.Rows.Count - 1
                arr(i) = dt.Rows(i).Field(Of T)(colName)
            Next

        End If
        Return arr

    End Function

End Class
