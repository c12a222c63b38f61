' Serves SQLite data to the rest of the program through the DBProviderBase methods. Each method
' opens its own connection from the connection string, runs one command and closes it again. A
' bare table or view name is turned into a select of all its columns. Errors are sent to the main
' view model's status bar with an error icon and the method returns Nothing, while success resets
' the status. ExecuteUpdate writes edited rows back using the key information that filling with
' keys provides.
Imports System.Data.SQLite
Imports System.Data.Common
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports System.Text

Public Class SQLiteDBProvider
    Inherits DBProviderBase

    ''' <summary>
    ''' providerName is ignored; the connection string alone chooses the database.
    ''' </summary>
    Public Overrides Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection
        Return New SQLiteConnection(connectionString)
    End Function

    Public Overrides Function ExecuteQuery(provider As String, connString As String, query As String) As DataTable
        Try
            Using conn As SQLiteConnection = CreateDbConnection(provider, connString)
                If conn Is Nothing Then Return Nothing

                conn.Open()

                Using cmd = New SQLiteCommand()
                    ' The prefix test ignores case but needs "SELECT" followed by a space. A query
                    ' with leading whitespace, a line break after SELECT, or any other statement
                    ' form is therefore wrapped as if it were a table name, so "Customers" becomes
                    ' "SELECT * FROM " plus the bracketed name.
                    If query.ToUpper.StartsWith("SELECT ") = False Then
                        query = "SELECT * FROM " & BracketedName(query)
                    End If

                    cmd.CommandText = query.Trim()
                    cmd.Connection = conn

                    Dim adapter = New SQLiteDataAdapter()
                    ' AddWithKey makes Fill copy the source's key columns into table.PrimaryKey,
                    ' which ExecuteUpdate requires before it will write changes back.
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    adapter.SelectCommand = cmd

                    Dim table As New DataTable

                    adapter.Fill(table)

                    conn.Close()
                    ' On success the status bar is reset. An exception in open, command setup or
                    ' fill goes to the Catch below, is shown with an error icon, and the caller
                    ' receives Nothing.
                    ViewModelLocator.Main.NotifyStatusDefault()
                    Return table
                End Using
            End Using

        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetAllTablesAndViews(provider As String, conn As DbConnection) As Tuple(Of String, Boolean)()
        Dim tbls = MultipleStringColumnsAsArray(conn.GetSchema("Tables"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) Tuple.Create(x, True))
        Dim vws = MultipleStringColumnsAsArray(conn.GetSchema("Views"), "TABLE_SCHEMA.TABLE_NAME").Select(Function(x) Tuple.Create(x, False))

        ' Tables are tagged True and views False, and ordering by that flag puts False first, so
        ' views come before tables, each group sorted by name.
        Return tbls.Concat(vws).OrderBy(Function(x) x.Item2).ThenBy(Function(x) x.Item1).ToArray()
    End Function

    Public Overloads Function GetQueryColumnNames(provider As String, connString As String, query As String) As String()
        Try
            Using conn As SQLiteConnection = CreateDbConnection(provider, connString)
                conn.Open()

                Using cmd = New SQLiteCommand()
                    If query.ToUpper.StartsWith("SELECT ") = False Then
                        query = "SELECT * FROM " & BracketedName(query)
                    End If

                    cmd.CommandText = query.Trim()
                    cmd.Connection = conn

                    Dim adapter = New SQLiteDataAdapter()
                    adapter.SelectCommand = cmd
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

                    Dim schema As New DataTable

                    ' FillSchema with Source reads column names and key information without
                    ' fetching any rows.
                    adapter.FillSchema(schema, SchemaType.Source)

                    conn.Close()
                    ViewModelLocator.Main.NotifyStatusDefault()

                    Return schema.Columns.Cast(Of DataColumn).Select(Function(col) col.ColumnName).ToArray()
                End Using
            End Using

        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetQuerySchema(provider As String, connString As String, query As String) As dsImport.QuerySchemaDataTable
        Try
            Using conn As SQLiteConnection = CreateDbConnection(provider, connString)
                If conn Is Nothing Then Return Nothing

                conn.Open()

                Using cmd = New SQLiteCommand()
                    If query.ToUpper.StartsWith("SELECT ") = False Then
                        query = "SELECT * FROM " & BracketedName(query)
                    End If

                    cmd.CommandText = query.Trim()
                    cmd.Connection = conn

                    Dim adapter = New SQLiteDataAdapter()
                    adapter.SelectCommand = cmd
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

                    Dim schema As New DataTable

                    adapter.FillSchema(schema, SchemaType.Source)

                    conn.Close()

                    Dim ret As New dsImport.QuerySchemaDataTable

                    For c As Integer = 0 To schema.Columns.Count - 1
                        ' Adds one result row per column with its name, the .NET type's full name
                        ' such as System.Int64, MaxLength (DataColumn reports -1 when no limit
                        ' applies), nullability, and whether the column is in the primary key.
                        ret.AddQuerySchemaRow(schema.Columns(c).ColumnName,
                                     schema.Columns(c).DataType.ToString,
                                     schema.Columns(c).MaxLength,
                                     schema.Columns(c).AllowDBNull,
                                     schema.PrimaryKey.Contains(schema.Columns(c)))
                    Next

                    ViewModelLocator.Main.NotifyStatusDefault()

                    Return ret
                End Using
            End Using

        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes back only rows in the Modified state; added and deleted rows are ignored. The result
    ''' comes from the last modified row executed, and any exception makes it False. Rows already
    ''' written stay written, since there is no transaction. The failure's message goes to the
    ''' status bar.
    ''' </summary>
    Public Overrides Function ExecuteUpdate(provider As String, connString As String, dataTable As DataTable, TableName As String) As Boolean
        ' Key columns exist only on a table filled with schema keys, as ExecuteQuery does, and
        ' without them no WHERE clause can be built.
        If dataTable.PrimaryKey Is Nothing OrElse dataTable.PrimaryKey.Length = 0 Then
            ViewModelLocator.DlgService.ShowMessage("This table does not contain key columns information and therefore cannot be updated.", True)
            Return False
        End If

        Dim command As SQLiteCommand = Nothing
        Dim hasRecs As Boolean = False

        Try
            ' Key columns are left out of SET and used only in WHERE. Names are bracketed as in the
            ' select, and parameters are named by column position. With key Id and columns Name
            ' and Title, this builds "UPDATE [T] SET [Name] = @p1,[Title] = @p2 WHERE [Id] = @p0".
            Dim colList As String = String.Join(",", dataTable.Columns.Cast(Of DataColumn).Where(Function(c) dataTable.PrimaryKey.Contains(c) = False).Select(Function(c) $"[{c.ColumnName}]"))
            Dim parmList As String = String.Join(",", dataTable.Columns.Cast(Of DataColumn).Where(Function(c) dataTable.PrimaryKey.Contains(c) = False).Select(Function(c) $"@p{c.Ordinal}"))
            Dim strQuery As New Text.StringBuilder
            strQuery.Append($"UPDATE {BracketedName(TableName)} SET ")
            ' The joined lists are split again so that each column is paired by position with its
            ' parameter, both coming from the same filtered column sequence.
            Dim cols = colList.Split(","c)
            Dim parms = parmList.Split(","c)
            For c = 0 To cols.Length - 1
                strQuery.Append($"{cols(c)} = {parms(c)},")
            Next
            Dim sql = strQuery.ToString.TrimEnd(","c)
            sql &= " WHERE "
            ' Composite keys are joined with AND and the trailing " AND " is cut off below, so
            ' keys A (ordinal 0) and B (ordinal 1) give "WHERE [A] = @p0 AND [B] = @p1".
            For Each c As DataColumn In dataTable.PrimaryKey
                sql &= $"[{c.ColumnName}] = @p{c.Ordinal} AND "
            Next
            If sql.EndsWith(" AND ") Then
                sql = sql.Remove(sql.Length - 5, 5)
            End If


            Using connection As SQLiteConnection = CreateDbConnection(provider, connString)
                connection.Open()

                command = New SQLiteCommand(sql, connection)
                Using command
                    For Each row As DataRow In dataTable.Rows
                        If row.RowState = DataRowState.Modified Then
                            ' Parameters are rebuilt for each row and cover every column, so the
                            ' key parameters carry the row's current key values next to the SET
                            ' values.
                            command.Parameters.Clear()
                            For Each c As DataColumn In dataTable.Columns
                                command.Parameters.AddWithValue($"@p{c.Ordinal}", row(c))
                            Next
                            ' ExecuteNonQuery returns the count of rows changed, so True means
                            ' this row's statement matched at least one record.
                            hasRecs = (command.ExecuteNonQuery() > 0)
                        End If
                    Next
                End Using

            End Using
        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            hasRecs = False
        End Try

        Return hasRecs
    End Function

End Class
