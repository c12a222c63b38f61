' Copies another table's columns, primary key and rows into a table whose rows are DataRowSelect,
' each with a print-selection flag kept outside the table's columns. Changing a row's flag raises
' the row's own PropertyChanged, then calls back into its table. The table then raises
' SelectionColumnChanging and PropertyChanged for the three selection-summary properties. ADO.NET
' row edits with a Change action reach the same notifications through OnRowChanging.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Xml.Schema

Public Class DataRowSelectChangingEventArgs
    Protected _action As DataRowAction
    Protected _row As DataRowSelect
    Public ReadOnly Property Action() As DataRowAction
        Get
            Return (Me._action)
        End Get
    End Property

    Public ReadOnly Property Row() As DataRowSelect
        Get
            Return (Me._row)
        End Get
    End Property

    Public Sub New(ByVal action As DataRowAction, ByVal row As DataRowSelect)
        MyBase.New()
        Me._action = action
        Me._row = row
    End Sub
End Class

Public Delegate Sub DataRowSelectChangingHandler(sender As Object, e As DataRowSelectChangingEventArgs)

Public Class DataTableSelect
    Inherits DataTable
    Implements INotifyPropertyChanged

    Public Event SelectionColumnChanging As DataRowSelectChangingHandler

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Default Public ReadOnly Property Item(ByVal idx As Integer) As DataRowSelect
        Get
            ' The cast holds because NewRowFromBuilder makes every row a DataRowSelect.
            Return CType(Me.Rows(idx), DataRowSelect)
        End Get
    End Property

    Protected Overrides Function GetSchema() As XmlSchema
        Return MyBase.GetSchema

    End Function

    Public Sub New(ByVal tbl As DataTable)
        MyBase.New("TABLE")

        For Each col As DataColumn In tbl.Columns
            ' Only name, type, expression and mapping carry over to the new column.
            Me.Columns.Add(New DataColumn(col.ColumnName, col.DataType, col.Expression, col.ColumnMapping))
        Next

        Dim keyColumns As New List(Of DataColumn)
        For Each col As DataColumn In tbl.PrimaryKey
            ' Key columns are found again by name, because the source's column objects belong to
            ' the other table and cannot key this one.
            Dim newCol = Columns.Item(col.ColumnName)
            keyColumns.Add(newCol)
        Next
        Me.PrimaryKey = keyColumns.ToArray

        'Ok, now setup the rows
        For Each row As DataRow In tbl.Rows
            Dim newRow As DataRow = Me.NewRow()
            ' Values are copied by position, which relies on the columns having been added in
            ' source order; the new row's flag starts False.
            newRow.ItemArray = row.ItemArray
            Me.Rows.Add(newRow)
        Next

        ' Marks the copied rows Unchanged so they do not appear as pending additions.
        AcceptChanges()
    End Sub

    Public Sub Add(ByVal row As DataRowSelect)
        Me.Rows.Add(row)
    End Sub

    Public Sub Remove(ByVal row As DataRowSelect)
        Me.Rows.Remove(row)
    End Sub

    ''' <summary>
    ''' Clone and Copy make the new table through this; the class has no parameterless constructor.
    ''' </summary>
    Protected Overrides Function CreateInstance() As DataTable
        ' With an empty source, the constructor copies no columns, key or rows.
        Return New DataTableSelect(New DataTable())
    End Function

    Protected Overrides Function GetRowType() As Type
        Return GetType(DataRowSelect)
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New DataRowSelect(builder)
    End Function

    Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
        MyBase.OnRowChanging(e)
        ' The subclass event is raised only after the base handlers have run.
        Dim selArgs As New DataRowSelectChangingEventArgs(e.Action, CType(e.Row, DataRowSelect))
        ''Ok.  Let's fire our event AFTER they've had a chance to change.
        OnDataRowSelectChanging(selArgs)
    End Sub

    Protected Overridable Sub OnDataRowSelectChanging(ByVal args As DataRowSelectChangingEventArgs)
        ' Add, Delete and other actions raise nothing; only edits reported as Change, or flag
        ' changes routed through OnPropertyChanged, notify listeners.
        If (args.Action = DataRowAction.Change) Then
            RaiseEvent SelectionColumnChanging(Me, args)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedRows)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedRowsCount)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelectionEmpty)))
        End If
    End Sub

    Public ReadOnly Property SelectedRows As IEnumerable(Of DataRowSelect)
        Get
            ' Evaluated lazily, so each enumeration rescans all rows and reflects the current
            ' flags.
            Return Me.Rows.Cast(Of DataRowSelect).Where(Function(r) r.SelectedForPrinting)
        End Get
    End Property

    Public ReadOnly Property SelectedRowsCount As Integer
        Get
            Return Me.Rows.Cast(Of DataRowSelect).Count(Function(r) r.SelectedForPrinting)
        End Get
    End Property

    Public ReadOnly Property IsSelectionEmpty As Boolean
        Get
            ' Any stops at the first selected row, so this can finish before scanning the whole
            ' table.
            Return Not (Me.Rows.Cast(Of DataRowSelect).Any(Function(r) r.SelectedForPrinting))
        End Get
    End Property

    ''' <summary>
    ''' Gives flag changes, which ADO.NET never sees because the flag is not a column, the same
    ''' Change path as column edits.
    ''' </summary>
    Friend Sub OnPropertyChanged(ByVal row As DataRowSelect)
        OnDataRowSelectChanging(New DataRowSelectChangingEventArgs(DataRowAction.Change, row))
    End Sub

End Class

Public Class DataRowSelect
    Inherits DataRow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _SelectedForPrinting As Boolean = False
    Public Property SelectedForPrinting As Boolean
        Get
            Return Me._SelectedForPrinting
        End Get
        Set(value As Boolean)
            ' Setting the current value again raises nothing.
            If (Me._SelectedForPrinting <> value) Then
                Me._SelectedForPrinting = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedForPrinting)))
                ' The row's Table must be a DataTableSelect for the table-level notifications to
                ' fire.
                DirectCast(Me.Table, DataTableSelect).OnPropertyChanged(Me)
            End If
        End Set
    End Property

    Friend Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
        ' The field already holds False, so the setter finds no change and the table callback is
        ' not reached during construction.
        Me.SelectedForPrinting = False
    End Sub

End Class
