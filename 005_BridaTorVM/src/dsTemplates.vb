Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration

''' <summary>
''' Card and sheet templates for new drawings. Lengths are in inches: margins, label size and page
''' size. A System template ships with the program and cannot be deleted.
''' </summary>
Partial Public Class dsTemplates
    Inherits Global.System.Data.DataSet

    Public Sub New()
        MyBase.New()
        Me.DataSetName = "dsTemplates"
        ' The data set holds this single Template table, and every row of it is a TemplateRow.
        MyBase.Tables.Add(New TemplateDataTable())
    End Sub

    Public Class TemplateDataTable
        Inherits Global.System.Data.TypedTableBase(Of TemplateRow)

        ''' <summary>
        ''' Raised after the base DataTable has run its own RowChanged handling, for every action on
        ''' a row: add, change, delete, commit and the others of DataRowAction.
        ''' </summary>
        Public Event TemplateRowChanged As TemplateRowChangeEventHandler

        ''' <summary>
        ''' Column names, in the order of AddTemplateRow and of the CSV columns.
        ''' </summary>
        Private Shared ReadOnly ColumnTypes As Tuple(Of String, Type, Object)() = {
            Tuple.Create("Name", GetType(String), CObj("")),
            Tuple.Create("Left", GetType(Double), CObj(0.0)),
            Tuple.Create("Right", GetType(Double), CObj(0.0)),
            Tuple.Create("Top", GetType(Double), CObj(0.0)),
            Tuple.Create("Bottom", GetType(Double), CObj(0.0)),
            Tuple.Create("LabelWidth", GetType(Double), CObj(0.0)),
            Tuple.Create("LabelHeight", GetType(Double), CObj(0.0)),
            Tuple.Create("Rows", GetType(Integer), CObj(1)),
            Tuple.Create("Columns", GetType(Integer), CObj(1)),
            Tuple.Create("System", GetType(Boolean), CObj(False)),
            Tuple.Create("PageWidth", GetType(Double), CObj(0.0)),
            Tuple.Create("PageHeight", GetType(Double), CObj(0.0)),
            Tuple.Create("Description", GetType(String), CObj(""))}

        Public Sub New()
            MyBase.New()
            Me.TableName = "Template"
            ' Columns are added in ColumnTypes order, which fixes both the ItemArray order in
            ' AddTemplateRow and the column order SaveAsCSV writes. AllowDBNull is False, so a
            ' field never set keeps its default value, such as 1 for Rows, rather than DBNull.
            For Each c In ColumnTypes
                MyBase.Columns.Add(New Global.System.Data.DataColumn(c.Item1, c.Item2) With {.DefaultValue = c.Item3, .AllowDBNull = False})
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Rows.Count also counts rows marked Deleted that have not yet been removed by
                ' AcceptChanges, so this can be larger than the number of rows SaveAsCSV writes.
                Return Me.Rows.Count
            End Get
        End Property

        Public Function AddTemplateRow(Name As String, Left As Double, Right As Double, Top As Double, Bottom As Double, LabelWidth As Double, LabelHeight As Double,
                                       Rows As Integer, Columns As Integer, System As Boolean, PageWidth As Double, PageHeight As Double, Description As String) As TemplateRow
            Dim row As TemplateRow = CType(Me.NewRow(), TemplateRow)
            ' The array must follow ColumnTypes exactly; a value that cannot be stored in its
            ' column's type makes the assignment throw before the row is added.
            row.ItemArray = New Object() {Name, Left, Right, Top, Bottom, LabelWidth, LabelHeight, Rows, Columns, System, PageWidth, PageHeight, Description}
            ' Adding the row raises RowChanged with the Add action, and OnRowChanged passes it on
            ' as TemplateRowChanged.
            Me.Rows.Add(row)
            Return row
        End Function

        ''' <summary>
        ''' Adds the templates of a CSV file whose first line names the columns. Numbers are read
        ''' in the invariant culture; a missing column or an empty field keeps the column default.
        ''' </summary>
        Public Sub LoadCSV(path As String)
            Using reader As New StreamReader(path)
                Using csv As New CsvReader(reader, New CsvConfiguration(Globalization.CultureInfo.InvariantCulture))
                    ' CsvHelper must read the first record before ReadHeader can take it as the
                    ' header, so these two calls have to stay in this order.
                    csv.Read()
                    csv.ReadHeader()
                    Dim header As String() = csv.HeaderRecord
                    Do While csv.Read()
                        Dim row As Global.System.Data.DataRow = Me.NewRow()
                        For i As Integer = 0 To header.Length - 1
                            Dim value As String = csv.GetField(i)
                            ' A header column that the table does not have is skipped, and an
                            ' empty field leaves the row with the column default.
                            If MyBase.Columns.Contains(header(i)) AndAlso Not String.IsNullOrEmpty(value) Then
                                ' The text is converted to the column type with the invariant
                                ' culture: "2.5" becomes 2.5 for a Double column and "True"
                                ' becomes True for System. "2.5" in an Integer column such as Rows
                                ' throws FormatException, which ends the load; the rows already
                                ' added stay in the table.
                                row(header(i)) = Convert.ChangeType(value, MyBase.Columns(header(i)).DataType, Globalization.CultureInfo.InvariantCulture)
                            End If
                        Next
                        ' The table has no key, so loading the same file twice adds each of its
                        ' templates twice.
                        Me.Rows.Add(row)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the current templates, deleted ones left out, in the form LoadCSV reads.
        ''' </summary>
        Public Sub SaveAsCSV(path As String)
            ' GetFullPath resolves a relative path against the current directory first, so the
            ' folder of a bare file name is created where the file will be written.
            Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            ' StreamWriter replaces any existing file at the path.
            Using writer As New StreamWriter(path)
                Using csv As New CsvWriter(writer, New CsvConfiguration(Globalization.CultureInfo.InvariantCulture))
                    For Each col As Global.System.Data.DataColumn In MyBase.Columns
                        csv.WriteField(col.ColumnName)
                    Next
                    csv.NextRecord()
                    For Each row As Global.System.Data.DataRow In Me.Rows
                        ' A Deleted row's values cannot be read, so writing it would throw
                        ' DeletedRowInaccessibleException.
                        If row.RowState <> Global.System.Data.DataRowState.Deleted Then
                            For Each col As Global.System.Data.DataColumn In MyBase.Columns
                                ' Written in the invariant culture, so 0.5 is written as "0.5" and
                                ' a Boolean as "True" or "False", the forms LoadCSV converts back.
                                csv.WriteField(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture))
                            Next
                            csv.NextRecord()
                        End If
                    Next
                End Using
            End Using
        End Sub

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            ' Copy and Clone of the table go through this, so they also give a TemplateDataTable.
            Return New TemplateDataTable()
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            ' NewRow builds each row through this method, which is why the casts to TemplateRow in
            ' AddTemplateRow and OnRowChanged hold.
            Return New TemplateRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(TemplateRow)
        End Function

        Protected Overrides Sub OnRowChanged(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' The event args carry the same row and the DataRowAction that the base event
            ' reported.
            RaiseEvent TemplateRowChanged(Me, New TemplateRowChangeEvent(CType(e.Row, TemplateRow), e.Action))
        End Sub
    End Class

    Public Class TemplateRow
        Inherits Global.System.Data.DataRow

        ''' <summary>
        ''' Rows are made only by the table through NewRowFromBuilder; other code gets one from
        ''' NewRow or AddTemplateRow.
        ''' </summary>
        Friend Sub New(rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property Name As String
            Get
                ' The columns never hold DBNull, so these conversions get a stored or default
                ' value: an untouched row reads Name as "" and Rows as 1.
                Return CStr(Me("Name"))
            End Get
            Set(value As String)
                Me("Name") = value
            End Set
        End Property

        Public Property Left As Double
            Get
                Return CDbl(Me("Left"))
            End Get
            Set(value As Double)
                Me("Left") = value
            End Set
        End Property

        Public Property Right As Double
            Get
                Return CDbl(Me("Right"))
            End Get
            Set(value As Double)
                Me("Right") = value
            End Set
        End Property

        Public Property Top As Double
            Get
                Return CDbl(Me("Top"))
            End Get
            Set(value As Double)
                Me("Top") = value
            End Set
        End Property

        Public Property Bottom As Double
            Get
                Return CDbl(Me("Bottom"))
            End Get
            Set(value As Double)
                Me("Bottom") = value
            End Set
        End Property

        Public Property LabelWidth As Double
            Get
                Return CDbl(Me("LabelWidth"))
            End Get
            Set(value As Double)
                Me("LabelWidth") = value
            End Set
        End Property

        Public Property LabelHeight As Double
            Get
                Return CDbl(Me("LabelHeight"))
            End Get
            Set(value As Double)
                Me("LabelHeight") = value
            End Set
        End Property

        Public Property Rows As Integer
            Get
                Return CInt(Me("Rows"))
            End Get
            Set(value As Integer)
                Me("Rows") = value
            End Set
        End Property

        Public Property Columns As Integer
            Get
                Return CInt(Me("Columns"))
            End Get
            Set(value As Integer)
                Me("Columns") = value
            End Set
        End Property

        Public Property System As Boolean
            Get
                Return CBool(Me("System"))
            End Get
            Set(value As Boolean)
                Me("System") = value
            End Set
        End Property

        Public Property PageWidth As Double
            Get
                Return CDbl(Me("PageWidth"))
            End Get
            Set(value As Double)
                Me("PageWidth") = value
            End Set
        End Property

        Public Property PageHeight As Double
            Get
                Return CDbl(Me("PageHeight"))
            End Get
            Set(value As Double)
                Me("PageHeight") = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return CStr(Me("Description"))
            End Get
            Set(value As String)
                Me("Description") = value
            End Set
        End Property
    End Class

    Public Class TemplateRowChangeEvent
        Inherits Global.System.EventArgs

        Public Sub New(row As TemplateRow, action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.Row = row
            Me.Action = action
        End Sub

        Public ReadOnly Property Row As TemplateRow
        Public ReadOnly Property Action As Global.System.Data.DataRowAction
    End Class

    Public Delegate Sub TemplateRowChangeEventHandler(sender As Object, e As TemplateRowChangeEvent)
End Class
