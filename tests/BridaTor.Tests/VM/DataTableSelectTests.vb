Imports System.ComponentModel
Imports System.Data
Imports BridaTor.VM
Imports Xunit

Public Class DataTableSelectTests

    ''' <summary>
    ''' Id is set as the key so the test can check that the copy keeps PrimaryKey as well as the
    ''' columns and rows.
    ''' </summary>
    Private Shared Function MakeTable() As DataTableSelect
        Dim source As New DataTable()
        source.Columns.Add("Id", GetType(Integer))
        source.Columns.Add("Name", GetType(String))
        source.PrimaryKey = {source.Columns("Id")}
        source.Rows.Add(1, "Ann")
        source.Rows.Add(2, "Bo")
        Return New DataTableSelect(source)
    End Function

    <Fact>
    Public Sub CopiesColumnsKeyAndRowsAsUnchanged()
        Dim t = MakeTable()
        Assert.Equal("Id", t.PrimaryKey.Single().ColumnName)
        Assert.Equal({"Ann", "Bo"}, t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.True(t.Rows.Cast(Of DataRow).All(Function(r) r.RowState = DataRowState.Unchanged))
    End Sub

    <Fact>
    Public Sub TickingARowRaisesTheChangingEventOnce()
        Dim t = MakeTable()
        Dim changing As New List(Of DataRowSelectChangingEventArgs)
        Dim props As New List(Of String)
        AddHandler t.SelectionColumnChanging, Sub(s, e) changing.Add(e)
        AddHandler t.PropertyChanged, Sub(s, e) props.Add(e.PropertyName)

        t(1).SelectedForPrinting = True
        ' Setting the same value a second time must raise nothing. This is why both the changing
        ' list and the property names are expected to hold exactly one round of events.
        t(1).SelectedForPrinting = True

        Assert.Same(t(1), changing.Single().Row)
        Assert.Equal(DataRowAction.Change, changing.Single().Action)
        ' A single tick raises these three names, in this order.
        Assert.Equal({"SelectedRows", "SelectedRowsCount", "IsSelectionEmpty"}, props)
        Assert.Same(t(1), t.SelectedRows.Single())
        Assert.Equal(1, t.SelectedRowsCount)
        Assert.False(t.IsSelectionEmpty)
    End Sub
End Class
