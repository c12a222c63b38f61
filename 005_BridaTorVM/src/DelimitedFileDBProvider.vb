' Lets plain text files stand in for a database: a CSV or tab-delimited file is read into a
' DataTable, its columns are reported as a schema, and a DataTable can be written back over the
' file. The read, schema and write methods each strip a leading "data source=" from the connection
' string. Each uses a comma for the "CSV File" provider and a tab for any other provider. All
' three share the TextFileHasHeaders answer, so the user is asked about headers only while that
' property is Nothing. Parse and write errors are caught, shown in the status bar, and turned into
' a Nothing or False result. Opening a connection or listing tables is refused with
' NotSupportedException.
Imports System.Data.Common
Imports System.IO
Imports System.Windows.Input
Imports CsvHelper
Imports CsvHelper.Configuration
Imports GenericParsing

Public Class DelimitedFileDBProvider
    Inherits DBProviderBase

    ''' <summary>
    ''' Cached answer to the headers question, shared by the read, schema and write methods. Nothing
    ''' means the question has not been asked, so the next call asks the user and stores the reply.
    ''' Setting it beforehand skips the dialog.
    ''' </summary>
    Public Property TextFileHasHeaders As Boolean? = Nothing

    Public Overrides Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection
        Throw New NotSupportedException("Text files  do not support or require a database connection.")
    End Function

    ''' <summary>
    ''' Parses the whole file into a DataTable. A non-empty query is applied as a DataView row
    ''' filter expression, not SQL: "Name = 'Smith'" keeps only matching rows, which ToTable copies
    ''' into a new table. An empty path or a missing file returns Nothing without a status message.
    ''' </summary>
    Public Overrides Function ExecuteQuery(provider As String, connString As String, query As String) As DataTable
        ' Removing the 12-character prefix turns "data source=C:\a.csv" into "C:\a.csv". The match
        ' is case-sensitive, and whatever remains must be only the path, because it goes straight
        ' to File.Exists.
        If connString.StartsWith("data source=") Then connString = connString.Remove(0, 12)
        If Not String.IsNullOrEmpty(connString) AndAlso IO.File.Exists(connString) Then
            Dim delimiter As Char
            ' Only the exact provider name "CSV File" gives a comma; every other name falls
            ' through to a tab.
            If provider = "CSV File" Then
                delimiter = ","c
            Else
                delimiter = vbTab(0)
            End If
            Dim HasHeaders As Boolean
            If Not TextFileHasHeaders.HasValue Then
                HasHeaders = ViewModelLocator.DlgService.AskBooleanQuestion("Does this data source file [" & Path.GetFileName(connString) & "] have headers?")
                TextFileHasHeaders = HasHeaders
            Else
                HasHeaders = TextFileHasHeaders.Value
            End If
            Try
                Using p = New GenericParserAdapter(connString)
                    p.ColumnDelimiter = delimiter
                    p.FirstRowHasHeader = HasHeaders
                    p.TextFieldType = FieldType.Delimited
                    Dim dt As DataTable = p.GetDataTable()
                    p.Close()
                    If Not String.IsNullOrEmpty(query) Then
                        Dim dv As New DataView(dt, query, "", DataViewRowState.CurrentRows)
                        dt = dv.ToTable
                    End If
                    ' Resets the status bar after a successful read.
                    ViewModelLocator.Main.NotifyStatusDefault()
                    Return dt
                End Using
            Catch ex As Exception
                ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    Public Overrides Function GetAllTablesAndViews(provider As String, conn As DbConnection) As Tuple(Of String, Boolean)()
        Throw New NotSupportedException("Text files do not contain tables or views.")
    End Function

    ''' <summary>
    ''' Reads only the first record and adds one schema row per parsed column, named by
    ''' GetColumnName. Every column is typed System.String, since delimited text carries no types.
    ''' If no record can be read, an error dialog is shown and the empty schema is still returned. A
    ''' missing file or an exception returns Nothing.
    ''' </summary>
    Public Overrides Function GetQuerySchema(provider As String, connString As String, query As String) As dsImport.QuerySchemaDataTable
        Try
            If connString.StartsWith("data source=") Then connString = connString.Remove(0, 12)
            If Not String.IsNullOrEmpty(connString) AndAlso IO.File.Exists(connString) Then
                Dim delimiter As Char
                If provider = "CSV File" Then
                    delimiter = ","c
                Else
                    delimiter = vbTab(0)
                End If
                Dim HasHeaders As Boolean
                ' _TextFileHasHeaders is the auto-property's backing field, so this reads the same
                ' cached answer as ExecuteQuery.
                If Not _TextFileHasHeaders.HasValue Then
                    HasHeaders = ViewModelLocator.DlgService.AskBooleanQuestion("Does this data source file [" & Path.GetFileName(connString) & "] have headers?")
                    TextFileHasHeaders = HasHeaders
                Else
                    HasHeaders = _TextFileHasHeaders.Value
                End If
                Dim schema As New dsImport.QuerySchemaDataTable
                Using p = New GenericParserAdapter(connString)
                    p.ColumnDelimiter = delimiter
                    p.FirstRowHasHeader = HasHeaders
                    p.TextFieldType = FieldType.Delimited
                    If Not schema Is Nothing Then schema.Dispose()
                    schema = New dsImport.QuerySchemaDataTable
                    If p.Read() Then
                        For I = 0 To p.ColumnCount - 1
                            schema.AddQuerySchemaRow(p.GetColumnName(I), "System.String", 0, True, False)
                        Next
                    Else
                        ViewModelLocator.DlgService.ShowMessage("Error occurred while reading the file.", True)
                    End If
                    p.Close()
                End Using
                ViewModelLocator.Main.NotifyStatusDefault()
                Return schema
            Else
                ViewModelLocator.Main.NotifyStatusUpdate("Specified file name is incorrect or file does not exist.", 0, StatusIcon.Error)
                Return Nothing
            End If
        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing file from dataTable using CsvHelper with the current culture, so
    ''' numbers and dates are formatted for that culture. CsvHelper also quotes fields that contain
    ''' the delimiter. A missing path returns False and creates nothing. True is returned only after
    ''' the whole write finishes.
    ''' </summary>
    Public Overrides Function ExecuteUpdate(provider As String, connString As String, dataTable As DataTable, TableName As String) As Boolean
        Try
            If connString.StartsWith("data source=") Then connString = connString.Remove(0, 12)
            If Not String.IsNullOrEmpty(connString) AndAlso IO.File.Exists(connString) Then
                Dim delimiter As Char
                If provider = "CSV File" Then
                    delimiter = ","c
                Else
                    delimiter = vbTab(0)
                End If
                Dim HasHeaders As Boolean
                If Not _TextFileHasHeaders.HasValue Then
                    HasHeaders = ViewModelLocator.DlgService.AskBooleanQuestion("Does this data source file [" & Path.GetFileName(connString) & "] have headers?")
                    TextFileHasHeaders = HasHeaders
                Else
                    HasHeaders = _TextFileHasHeaders.Value
                End If
                ' Opening the StreamWriter truncates the file, so it is rewritten from scratch:
                ' a line of column names when the file has headers, then every row in Rows order.
                Using w = New StreamWriter(connString)
                    Dim config = New CsvConfiguration(Globalization.CultureInfo.CurrentCulture) With {.Delimiter = delimiter}
                    ' The third argument leaves w open when csv is disposed. csv.Flush pushes
                    ' CsvHelper's buffer into w, and w is then flushed and closed explicitly.
                    Using csv = New CsvWriter(w, config, True)
                        ' Uses the same headers answer as reading, so a file read with headers
                        ' gets its column names back as the first line.
                        If HasHeaders Then
                            For Each col As DataColumn In dataTable.Columns
                                csv.WriteField(col.ColumnName)
                            Next
                            csv.NextRecord()
                        End If
                        For Each row As DataRow In dataTable.Rows
                            For Each col As DataColumn In dataTable.Columns
                                csv.WriteField(row(col))
                            Next
                            csv.NextRecord()
                        Next
                        csv.Flush()
                    End Using
                    w.Flush()
                    w.Close()
                End Using
                ViewModelLocator.Main.NotifyStatusDefault()
            Else
                ViewModelLocator.Main.NotifyStatusUpdate("Specified file name is incorrect or file does not exist.", 0, StatusIcon.Error)
                Return False
            End If
        Catch ex As Exception
            ViewModelLocator.Main.NotifyStatusUpdate(ex.Message, 0, StatusIcon.Error)
            Return False
        End Try
        Return True
    End Function


End Class


''' <summary>
''' An ICommand that never runs: CanExecute always returns False, Execute does nothing and
''' CanExecuteChanged is never raised, so a bound control stays disabled.
''' </summary>
Public Class NullCommand
    Implements ICommand

    Public Sub Execute(parameter As Object) Implements ICommand.Execute

    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return False
    End Function

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

End Class
