Imports System.Data.Common

''' <summary>
''' Base of the data-source providers. DataSource picks a subclass by provider name and calls it
''' with the provider's invariant name and connection string; the query argument is SQL text or a
''' table name.
''' </summary>
Public MustInherit Class DBProviderBase

    ''' <summary>
    ''' The ADO.NET providers registered on this machine: one row per provider, with the columns
    ''' Name, Description, InvariantName and AssemblyQualifiedName.
    ''' </summary>
    Public Shared Function GetProviderFactoryClasses() As DataTable
        Return DbProviderFactories.GetFactoryClasses()
    End Function

    Public MustOverride Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection

    Public MustOverride Function ExecuteQuery(provider As String, connString As String, query As String) As DataTable

    ''' <summary>
    ''' Item1 is the table or view name, Item2 is True for a table and False for a view.
    ''' </summary>
    Public MustOverride Function GetAllTablesAndViews(provider As String, conn As DbConnection) As Tuple(Of String, Boolean)()

    Public MustOverride Function GetQuerySchema(provider As String, connString As String, query As String) As dsImport.QuerySchemaDataTable

    ''' <summary>
    ''' Writes the table's modified rows back to TableName; True when the write succeeded.
    ''' </summary>
    Public MustOverride Function ExecuteUpdate(provider As String, connString As String, dataTable As DataTable, TableName As String) As Boolean

    ''' <summary>
    ''' Runs ExecuteQuery on a worker thread.
    ''' </summary>
    Public Overridable Function ExecuteQueryAsync(provider As String, connString As String, query As String) As Threading.Tasks.Task(Of DataTable)
        Return Threading.Tasks.Task.Run(Function() ExecuteQuery(provider, connString, query))
    End Function

    ''' <summary>
    ''' Joins the named columns of each row with ".", leaving out empty and null parts. For example
    ''' "TABLE_SCHEMA.TABLE_NAME" gives "dbo.Badges", or "Badges" where the schema is empty.
    ''' </summary>
    Protected Shared Function MultipleStringColumnsAsArray(dt As DataTable, columns As String) As String()
        Dim colNames As String() = columns.Split("."c)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(".", colNames.Select(Function(c) If(r.IsNull(c), "", r(c).ToString())).Where(Function(s) s <> ""))).ToArray()
    End Function

    ''' <summary>
    ''' Brackets each "."-separated part of a table name, keeping brackets already there: "dbo.My
    ''' Table" and "[dbo].My Table" both give "[dbo].[My Table]".
    ''' </summary>
    Protected Shared Function BracketedName(name As String) As String
        Return String.Join(".", name.Split("."c).Select(Function(x) "[" & x.Trim("[]".ToCharArray()) & "]"))
    End Function

End Class
