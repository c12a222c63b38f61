' Holds the settings of one data source for a drawing: the provider, the connection string, a
' table or query, and the text-file header flag. It loads that source's rows into a
' DataTableSelect exposed as Table. Setting some properties drives the commands: changing the
' connection string or query text re-checks which commands can run, and choosing a table or
' switching query mode starts a load by itself. Each load picks a provider object from the
' SelectedProvider string (delimited file, SQLite, or generic). It reads the column schema first
' and fetches rows only when a schema comes back. Replacing Table disposes the previous instance,
' unhooks its selection event and broadcasts a DataSourceChanged message. Members marked
' XmlIgnore/IgnoreDataMember are left out of serialization, so providers, tables, columns and rows
' are rebuilt only by the constructor and the commands.
Imports System.Data.Common
Imports BridaTor.Common
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.Command
Imports System.ComponentModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports System.Runtime.Serialization
Imports System.IO
Imports BridaTor

Public Class DataSource : Inherits ObservableObject
    ''' <summary>
    ''' Builds the provider list from the factory table returned by GetProviderFactoryClasses,
    ''' mapping invariant name to display name. It then appends two delimited-file entries whose key
    ''' and label are the same string. SQLite is added by hand only when no factory already
    ''' registers it, because Dictionary.Add throws on a duplicate key.
    ''' </summary>
    Sub New()
        _Providers = DBProviderBase.GetProviderFactoryClasses.AsEnumerable.ToDictionary(Of String, String)(Function(r) r.Field(Of String)("InvariantName"), Function(r) r.Field(Of String)("Name"))

        _Providers.Add("CSV File", "CSV File")
        _Providers.Add("Tab-delimited File", "Tab-delimited File")
        If Not _Providers.Any(Function(p) p.Key = "System.Data.SQLite") Then
            _Providers.Add("System.Data.SQLite", "SQLite database")
        End If
    End Sub

    ''' <summary>
    ''' Its commands are re-queried in Table_SelectionChanging without a null check, so it has to be
    ''' assigned before rows are selected.
    ''' </summary>
    Private _DVM As DrawingVM
    Public Property Drawing As DrawingVM
        Get
            Return _DVM
        End Get
        Set(ByVal value As DrawingVM)
            _DVM = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to OleDb, which the browse dialog maps to the Access data source.
    ''' </summary>
    Private _SelectedProvider As String = "System.Data.OleDb"
    Public Property SelectedProvider As String
        Get
            Return _SelectedProvider
        End Get
        Set(ByVal value As String)
            If _SelectedProvider <> value Then
                _SelectedProvider = value
                RaisePropertyChanged("SelectedProvider")
            End If
        End Set
    End Property

    Private _ConnectionString As String = ""
    Public Property ConnectionString As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            If _ConnectionString <> value Then
                _ConnectionString = value
                RaisePropertyChanged("ConnectionString")
                ' Refresh is offered only for database providers with a non-empty connection
                ' string, so its enabled state depends on this value.
                Me.RefreshTablesCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _RaiseExceptionOnError As Boolean = False
    Public Property RaiseExceptionOnError As Boolean
        Get
            Return _RaiseExceptionOnError
        End Get
        Set(value As Boolean)
            If _RaiseExceptionOnError <> value Then
                _RaiseExceptionOnError = value
                RaisePropertyChanged(NameOf(RaiseExceptionOnError))
            End If
        End Set
    End Property

    Private _IsQuery As Boolean = False
    Public Property IsQuery As Boolean
        Get
            Return _IsQuery
        End Get
        Set(ByVal value As Boolean)
            If _IsQuery <> value Then
                _IsQuery = value
                RaisePropertyChanged("IsQuery")
                ' The mode decides which text goes to the provider (Query or SelectedTable). The
                ' new mode is therefore loaded straight away with the synchronous command when it
                ' can run.
                Me.RefreshTablesCommand.RaiseCanExecuteChanged()
                Me.GetDataCommand.RaiseCanExecuteChanged()
                If Me.GetDataCommand.CanExecute(Nothing) Then
                    Me.GetDataCommand.Execute(Nothing)
                End If
            End If
        End Set
    End Property

    Private _Query As String = ""
    Public Property Query As String
        Get
            Return _Query
        End Get
        Set(ByVal value As String)
            If _Query <> value Then
                _Query = value
                RaisePropertyChanged("Query")
                Me.GetDataCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _IsQueryExecuting As Boolean = False
    Public Property IsQueryExecuting As Boolean
        Get
            Return _IsQueryExecuting
        End Get
        Set(ByVal value As Boolean)
            If _IsQueryExecuting <> value Then
                _IsQueryExecuting = value
                RaisePropertyChanged("IsQueryExecuting")
            End If
        End Set
    End Property

    Private _Providers As Dictionary(Of String, String) = Nothing
    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property Providers As Dictionary(Of String, String)
        Get
            Return _Providers
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            If _Providers IsNot value Then
                _Providers = value
                RaisePropertyChanged("Providers")
            End If
        End Set
    End Property

    Private _Tables() As Tuple(Of String, Boolean)
    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property Tables As Tuple(Of String, Boolean)()
        Get
            Return _Tables
        End Get
        Set(ByVal value As Tuple(Of String, Boolean)())
            If _Tables IsNot value Then
                _Tables = value
                RaisePropertyChanged("Tables")
            End If
        End Set
    End Property

    Private _SelectedTable As String = ""
    Public Property SelectedTable As String
        Get
            Return _SelectedTable
        End Get
        Set(ByVal value As String)
            If _SelectedTable <> value Then
                _SelectedTable = value
                RaisePropertyChanged("SelectedTable")
                Me.GetDataCommand.RaiseCanExecuteChanged()
                ' Picking a table loads it at once through the asynchronous command. That
                ' command's CanExecute is False while IsQueryExecuting, so choosing another table
                ' during a fetch does not start a second one.
                If Me.GetDataAsyncCommand.CanExecute(Nothing) Then
                    Me.GetDataAsyncCommand.Execute(Nothing)
                End If
            End If
        End Set
    End Property

    Private _Columns As dsImport.QuerySchemaDataTable = Nothing
    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property Columns As dsImport.QuerySchemaDataTable
        Get
            Return _Columns
        End Get
        Set(ByVal value As dsImport.QuerySchemaDataTable)
            ' ObservableObject's Set assigns and raises PropertyChanged only when the value
            ' differs. ColumnNames is raised every time because it is computed from Columns.
            [Set](_Columns, value)
            RaisePropertyChanged(NameOf(ColumnNames))
        End Set
    End Property

    <XmlIgnore()> <IgnoreDataMember()> _
    Public ReadOnly Property ColumnNames As String()
        Get
            ' The null-conditional operators yield Nothing instead of throwing when no schema has
            ' been read.
            Return _Columns?.Select(Function(c) c.Name)?.ToArray()
        End Get
    End Property

    Public ReadOnly Property HasSource As Boolean
        Get
            ' A source exists when the active mode has non-empty text (query text in query mode,
            ' table name otherwise). The delimited-file providers always count, since they use no
            ' table name. Example: IsQuery False, SelectedTable "" and provider "CSV File" gives
            ' True.
            Return (If(_IsQuery, _Query <> "", _SelectedTable <> "")) OrElse _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File"
        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty table so bindings have something before the first load. Only instances
    ''' assigned through the setter are subscribed to SelectionColumnChanging.
    ''' </summary>
    Private _Table As New DataTableSelect(New DataTable())
    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property Table As DataTableSelect
        Get
            Return _Table
        End Get
        Set(ByVal value As DataTableSelect)
            If _Table IsNot value Then
                ' The old instance is unhooked, then disposed here. Any other reference to it
                ' should not be used after Table has been replaced.
                If _Table IsNot Nothing Then
                    RemoveHandler _Table.SelectionColumnChanging, AddressOf Table_SelectionChanging
                    _Table.Dispose()
                End If
                _Table = value
                If _Table IsNot Nothing Then AddHandler _Table.SelectionColumnChanging, AddressOf Table_SelectionChanging
                RaisePropertyChanged("Table")
                ' Other view models learn through the default Messenger that the rows changed. The
                ' message is sent for every replacement, including one with Nothing.
                Messenger.Default.Send(ApplicationMessageType.DataSourceChanged)
            End If
        End Set
    End Property
    ''' <summary>
    ''' A change in row selection affects whether batch printing, print preview, photo mapping and
    ''' album refresh can run, so their enabled states are queried again.
    ''' </summary>
    Private Sub Table_SelectionChanging(sender As Object, e As DataRowSelectChangingEventArgs)
        Me.Drawing.CreatePhotoMappingsForSelectedRowsCommand.RaiseCanExecuteChanged()
        Me.Drawing.PrintBatchCommand.RaiseCanExecuteChanged()
        Me.Drawing.PrintPreviewBatchCommand.RaiseCanExecuteChanged()
        ViewModelLocator.Main.Album.RefreshCommand.RaiseCanExecuteChanged()
    End Sub

    Private _TextFileHasHeaders As Boolean? = Nothing
    Public Property TextFileHasHeaders As Boolean?
        Get
            Return _TextFileHasHeaders
        End Get
        Set(value As Boolean?)
            ' If either side is Nothing, `=` yields Nothing, GetValueOrDefault gives False and the
            ' assignment goes ahead. So Nothing to Nothing still assigns and raises
            ' PropertyChanged, while True to True is skipped. Nothing is handed to the
            ' delimited-file provider, and the value it ends with is copied back after each load.
            If Not (_TextFileHasHeaders = value).GetValueOrDefault() Then
                _TextFileHasHeaders = value
                RaisePropertyChanged(NameOf(TextFileHasHeaders))
            End If
        End Set
    End Property

    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property BrowseConnectionStringCommand As RelayCommand = New RelayCommand(AddressOf BrowseConnectionString_Executed, Function() True)

    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property RefreshTablesCommand As RelayCommand = New RelayCommand(AddressOf RefreshTables_Executed, AddressOf RefreshTables_CanExecute)

    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property GetDataCommand As RelayCommand = New RelayCommand(AddressOf GetData_Executed, AddressOf GetData_CanExecute)

    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property GetDataAsyncCommand As RelayCommand = New RelayCommand(AddressOf GetDataAsync_Executed, AddressOf GetDataAsync_CanExecute)

    <XmlIgnore()> <IgnoreDataMember()> _
    Public Property UpdateDataSourceCommand As RelayCommand = New RelayCommand(AddressOf UpdateDataSource_Executed, Function() True)

    Private Function RefreshTables_CanExecute() As Boolean
        ' Listing tables needs a database provider outside query mode. Delimited files have no
        ' table list, and query mode does not use one.
        Return _SelectedProvider <> "" AndAlso _SelectedProvider <> "CSV File" AndAlso _SelectedProvider <> "Tab-delimited File" AndAlso _ConnectionString <> "" AndAlso Not _IsQuery
    End Function

    Private Sub BrowseConnectionString_Executed()
        ' The Using disposes the dialog on every path, including the early Exit Sub branches for
        ' SQLite and text files.
        Using l_Dialog As New Microsoft.Data.ConnectionUI.DataConnectionDialog()
            Microsoft.Data.ConnectionUI.DataSource.AddStandardDataSources(l_Dialog)

            ' Preselects the dialog's data source and provider to match the current provider. SQL
            ' Server CE names set nothing and open the dialog with its defaults. An unknown
            ' provider shows a message, and the dialog still opens after it.
            Select Case _SelectedProvider
                Case "System.Data.Odbc"
                    l_Dialog.SelectedDataSource = Microsoft.Data.ConnectionUI.DataSource.OdbcDataSource
                    l_Dialog.SelectedDataProvider = Microsoft.Data.ConnectionUI.DataProvider.OdbcDataProvider
                Case "System.Data.OleDb"
                    l_Dialog.SelectedDataSource = Microsoft.Data.ConnectionUI.DataSource.AccessDataSource
                Case "System.Data.OracleClient"
                    l_Dialog.SelectedDataSource = Microsoft.Data.ConnectionUI.DataSource.OracleDataSource
                    l_Dialog.SelectedDataProvider = Microsoft.Data.ConnectionUI.DataProvider.OracleDataProvider
                Case "System.Data.SqlClient"
                    l_Dialog.SelectedDataSource = Microsoft.Data.ConnectionUI.DataSource.SqlDataSource
                    l_Dialog.SelectedDataProvider = Microsoft.Data.ConnectionUI.DataProvider.SqlDataProvider
                Case "System.Data.SqlServerCe.4.0", "System.Data.SqlServerCe.3.5"
                Case "System.Data.SQLite", "SQLite database"
                    ' SQLite skips the connection dialog and uses a file picker; an empty result
                    ' means nothing was chosen.
                    Dim l_DB As String = ViewModelLocator.DlgService.ShowOpen(FileFilterType.SQLiteDB, "", "Select SQLite Database")
                    If l_DB <> "" Then
                        ' FailIfMissing makes opening fail when the file does not exist, instead
                        ' of creating a new empty SQLite database.
                        Me.ConnectionString = "data source=" & l_DB & ";FailIfMissing=True"
                        Try
                            ' Listing the tables and selecting the first one starts an
                            ' asynchronous load through the SelectedTable setter. Exceptions
                            ' thrown here are reported as a failure to open the database.
                            If Me.RefreshTablesCommand.CanExecute(Nothing) Then
                                Me.RefreshTablesCommand.Execute(Nothing)
                                If _Tables IsNot Nothing AndAlso _Tables.Length > 0 Then Me.SelectedTable = _Tables.First.Item1
                            End If
                        Catch ex As Exception
                            ViewModelLocator.DlgService.ShowMessage("Failed to open selected database. The error message is: " & ex.Message, True)
                        End Try
                    End If
                    Exit Sub
                Case "CSV File", "Tab-delimited File"
                    Dim l_File As String = ViewModelLocator.DlgService.ShowOpen(FileFilterType.CommaSeparatedData, "", "Select Data File")
                    If l_File <> "" Then
                        ' The header flag is reset only when the path is not already part of the
                        ' connection string, so choosing the same file again keeps the earlier
                        ' header setting. The check is a plain substring match.
                        If Not Me.ConnectionString.Contains(l_File) Then Me.TextFileHasHeaders = Nothing
                        Me.ConnectionString = "data source=" & l_File
                        Me.Tables = Nothing
                        ' The Tables setter raises only when the reference changes, so this
                        ' explicit raise refreshes bindings even when Tables was already Nothing.
                        RaisePropertyChanged(NameOf(Tables))
                        If Me.GetDataCommand.CanExecute(Nothing) Then Me.GetDataCommand.Execute(Nothing)
                    End If
                    Exit Sub
                Case Else
                    ViewModelLocator.DlgService.ShowMessage("Invalid Provider selected.", True)
            End Select

            If Microsoft.Data.ConnectionUI.DataConnectionDialog.Show(l_Dialog) = Windows.Forms.DialogResult.OK Then
                ' The provider chosen inside the dialog overwrites SelectedProvider, so all later
                ' loads use it.
                Me.SelectedProvider = l_Dialog.SelectedDataProvider.Name
                Me.ConnectionString = l_Dialog.ConnectionString
                If Me.RefreshTablesCommand.CanExecute(Nothing) Then
                    Me.RefreshTablesCommand.Execute(Nothing)
                    If _Tables IsNot Nothing AndAlso _Tables.Length > 0 Then Me.SelectedTable = _Tables.First.Item1
                End If
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Picks the provider implementation from the provider string. Every name other than the
    ''' delimited-file entries and System.Data.SQLite goes to the generic provider, which receives
    ''' the invariant name along with the connection string.
    ''' </summary>
    Private Sub RefreshTables_Executed()
        Dim l_DB As DBProviderBase
        If _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File" Then
            l_DB = New DelimitedFileDBProvider
        ElseIf _SelectedProvider = "System.Data.SQLite" Then
            l_DB = New SQLiteDBProvider
        Else
            l_DB = New GenericDBProvider
        End If

        If _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File" Then
            Me.Tables = Nothing
            Me.GetDataCommand.RaiseCanExecuteChanged()
        Else
            ' A Nothing connection is reported as not created. Whether opening succeeded is judged
            ' by checking State after the attempt, not by the caught exception alone.
            Dim DBCon As DbConnection = l_DB.CreateDbConnection(_SelectedProvider, _ConnectionString)
            If DBCon IsNot Nothing Then
                'We might get an exception while trying to open connection - trap it
                Try
                    DBCon.Open()
                Catch ex As Exception
                    ViewModelLocator.DlgService.ShowMessage("Database connection could not be opened. Make sure you have selected correct provider and the connection string is valid.", True)
                End Try
                If DBCon.State = ConnectionState.Open Then
                    Me.Tables = l_DB.GetAllTablesAndViews(_SelectedProvider, DBCon)
                    Me.GetDataCommand.RaiseCanExecuteChanged()
                Else
                    ViewModelLocator.DlgService.ShowMessage("Database connection could not be opened. Make sure you have selected correct provider and the connection string is valid.", True)
                End If
                ' The connection is closed once the table list has been read, so none is held open
                ' between calls.
                DBCon.Dispose()
            Else
                ViewModelLocator.DlgService.ShowMessage("Database connection could not be created. Make sure you have selected correct provider and the connection string is valid.", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Synchronous load. It reads the schema, then the rows, with the same provider, connection
    ''' string and source text; the source text is the query in query mode and the table name
    ''' otherwise.
    ''' </summary>
    Private Sub GetData_Executed()
        Dim l_DB As DBProviderBase
        If _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File" Then
            l_DB = New DelimitedFileDBProvider With {
                .TextFileHasHeaders = _TextFileHasHeaders
            }
            'Just to be on the safe side; reset query and table name
            _Query = ""
            ' These backing fields are cleared without raising events. The raises at the end of
            ' this method publish them once the load has finished.
            _IsQuery = False
            _SelectedTable = ""
        ElseIf _SelectedProvider = "System.Data.SQLite" Then
            l_DB = New SQLiteDBProvider
        Else
            l_DB = New GenericDBProvider
        End If

        ' Nothing from GetQuerySchema is treated as failure and clears Table without fetching
        ' rows. For delimited files the fields cleared above make If(False, "", "") pass an empty
        ' string.
        Me.Columns = l_DB.GetQuerySchema(_SelectedProvider, _ConnectionString, If(_IsQuery, _Query, _SelectedTable))
        If Me.Columns IsNot Nothing Then
            'Columns schema successfully retrieved. Attempt to get data
            Dim l_Table As DataTable = l_DB.ExecuteQuery(_SelectedProvider, _ConnectionString, If(_IsQuery, _Query, _SelectedTable))
            Try
                'The DataTableSelect existing instance should be disposed BEFORE we claim new memory for a new instance (if we're replacing)
                Me.Table = New DataTableSelect(l_Table)
            Catch ex As Exception
                ' When RaiseExceptionOnError is set, the exception goes to whoever ran the command
                ' instead of being shown in a message box. Only errors from building the
                ' DataTableSelect reach this handler, because ExecuteQuery is called outside the
                ' Try.
                If Not RaiseExceptionOnError Then
                    If TypeOf ex Is OutOfMemoryException Then
                        ViewModelLocator.DlgService.ShowMessage("System is out of memory. If you're fetching a large set of data, try to filter unnecessary rows/columns by using a Query instead.", True)
                    Else
                        ViewModelLocator.DlgService.ShowMessage("The following error occurred while trying to fetch data: " & ex.Message, True)
                    End If
                Else
                    Throw ex
                End If
            End Try
        Else
            Me.Table = Nothing
        End If

        'Update the TextFileHasHeaders property to carry it to XTB
        If TypeOf l_DB Is DelimitedFileDBProvider Then TextFileHasHeaders = DirectCast(l_DB, DelimitedFileDBProvider).TextFileHasHeaders
        ' Publishes Query, IsQuery and SelectedTable after every load, for database providers as
        ' well as for the fields cleared directly for delimited files.
        RaisePropertyChanged(NameOf(Query))
        RaisePropertyChanged(NameOf(IsQuery))
        RaisePropertyChanged(NameOf(SelectedTable))
    End Sub

    ''' <summary>
    ''' Writes the rows in Table back through the provider, which addresses them by SelectedTable.
    ''' Query-based sources are refused because they have no table name to write to.
    ''' </summary>
    Private Sub UpdateDataSource_Executed()
        'This requires the dataset returned has a single table
        If Me.IsQuery Then
            ViewModelLocator.DlgService.ShowMessage("Update operation is not available for query-based data sources.", True)
            Exit Sub
        End If

        Dim l_DB As DBProviderBase
        If _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File" Then
            l_DB = New DelimitedFileDBProvider With {
                .TextFileHasHeaders = _TextFileHasHeaders
            }
            'Just to be on the safe side; reset query and table name
            _Query = ""
            _IsQuery = False
            _SelectedTable = ""
        ElseIf _SelectedProvider = "System.Data.SQLite" Then
            l_DB = New SQLiteDBProvider
        Else
            l_DB = New GenericDBProvider
        End If

        ' For delimited files SelectedTable was cleared just above, so an empty name is passed
        ' here.
        l_DB.ExecuteUpdate(Me.SelectedProvider, Me.ConnectionString, Me.Table, Me.SelectedTable)
    End Sub


    Private Function GetData_CanExecute() As Boolean
        ' Uses the same condition as GetDataAsync_CanExecute. IsQueryExecuting keeps a synchronous
        ' load from starting while an asynchronous fetch is running.
        Return _SelectedProvider <> "" AndAlso _ConnectionString <> "" AndAlso (Me.HasSource OrElse Me._SelectedProvider = "CSV File" OrElse Me._SelectedProvider = "Tab-Delimited File") AndAlso Not Me.IsQueryExecuting
    End Function

    Private Sub GetDataAsync_Executed()
        Dim l_DB As DBProviderBase
        ' The current rows are released before the schema is read. Table keeps pointing at this
        ' disposed instance until the continuation or the else branch replaces it. Unlike
        ' GetData_Executed, the query and table fields are not cleared here for delimited files.
        If Table IsNot Nothing Then Table.Dispose()
        If _SelectedProvider = "CSV File" OrElse _SelectedProvider = "Tab-delimited File" Then
            l_DB = New DelimitedFileDBProvider With {
                .TextFileHasHeaders = _TextFileHasHeaders
            }
        ElseIf _SelectedProvider = "System.Data.SQLite" Then
            l_DB = New SQLiteDBProvider
        Else
            l_DB = New GenericDBProvider
        End If

        Me.Columns = l_DB.GetQuerySchema(_SelectedProvider, _ConnectionString, If(_IsQuery, _Query, _SelectedTable))
        ' No fetch starts when the schema cannot be read, and IsQueryExecuting stays False. As in
        ' GetData_Executed, Table is then cleared, since its rows were released above.
        If Me.Columns IsNot Nothing Then
            ' The flag is set before the fetch starts, so both load commands report CanExecute
            ' False and cannot be re-entered. Its setter does not notify the commands, hence the
            ' explicit RaiseCanExecuteChanged.
            IsQueryExecuting = True
            Me.GetDataAsyncCommand.RaiseCanExecuteChanged()
            l_DB.ExecuteQueryAsync(_SelectedProvider, _ConnectionString, If(_IsQuery, _Query, _SelectedTable)).ContinueWith(
                Sub(Tsk As System.Threading.Tasks.Task(Of DataTable))
                    DispatcherHelper.CheckBeginInvokeOnUI(
                        Sub()
                            ' The flag is cleared before the result is read, so a failed fetch
                            ' still re-enables the command.
                            IsQueryExecuting = False
                            Me.GetDataAsyncCommand.RaiseCanExecuteChanged()
                            Try
                                'The DataTableSelect existing instance (if any) should be disposed BEFORE we claim new memory for a new instance
                                ' GetResult throws the fetch's own exception, not one wrapping it.
                                Me.Table = New DataTableSelect(Tsk.GetAwaiter().GetResult())
                            Catch ex As Exception
                                ' The released rows are not left bound.
                                Me.Table = Nothing
                                If TypeOf ex Is OutOfMemoryException Then
                                    ViewModelLocator.DlgService.ShowMessage("System is out of memory. If you're fetching a large set of data, try to filter unnecessary rows/columns by using a Query instead.", True)
                                Else
                                    ViewModelLocator.DlgService.ShowMessage("The following error occurred while trying to fetch data: " & ex.Message, True)
                                End If
                            End Try
                            ' Copies back the header flag the provider ended with, after success
                            ' and failure alike.
                            If TypeOf l_DB Is DelimitedFileDBProvider Then Me.TextFileHasHeaders = DirectCast(l_DB, DelimitedFileDBProvider).TextFileHasHeaders
                        End Sub
                    )
                End Sub
            )
        Else
            Me.Table = Nothing
        End If
    End Sub

    Private Function GetDataAsync_CanExecute() As Boolean
        'Reenter can execute when query/table execution has ended
        Return _SelectedProvider <> "" AndAlso _ConnectionString <> "" AndAlso (Me.HasSource OrElse Me._SelectedProvider = "CSV File" OrElse Me._SelectedProvider = "Tab-Delimited File") AndAlso Not Me.IsQueryExecuting
    End Function

End Class
