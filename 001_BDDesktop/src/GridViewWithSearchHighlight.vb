Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' A data grid over a DataTable whose columns are built by GenerateColumns: a check box per row
''' for SelectedForPrinting, then one text column per table column. Cells whose text contains
''' SearchText (SearchValueConverter) are highlighted.
''' </summary>
Public Class GridViewWithSearchHighlight
    Inherits DataGrid

    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String), GetType(GridViewWithSearchHighlight), New PropertyMetadata(""))

    Public Property SearchText As String
        Get
            Return CType(GetValue(SearchTextProperty), String)
        End Get
        Set(value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SearchValueConverter As New SearchValueConverter

    Public Sub New()
        AutoGenerateColumns = False
        CanUserAddRows = False
        CanUserDeleteRows = False
    End Sub

    ''' <summary>
    ''' Rebuilds the columns for dt and shows its rows. Nothing clears the grid.
    ''' </summary>
    Public Overloads Sub GenerateColumns(dt As System.Data.DataTable)
        Columns.Clear()
        If dt Is Nothing Then
            ItemsSource = Nothing
            Return
        End If

        ' The grid's own cell style (set in markup) stays in force under the highlight.
        Dim cellStyle As New Style(GetType(DataGridCell), Me.CellStyle)
        Dim highlight As New DataTrigger With {.Value = True}
        Dim mb As New MultiBinding With {.Converter = _SearchValueConverter}
        mb.Bindings.Add(New Binding With {.RelativeSource = RelativeSource.Self})
        mb.Bindings.Add(New Binding("SearchText") With {.Source = Me})
        highlight.Binding = mb
        highlight.Setters.Add(New Setter(DataGridCell.BackgroundProperty, Brushes.Yellow))
        highlight.Setters.Add(New Setter(DataGridCell.ForegroundProperty, Brushes.Black))
        cellStyle.Triggers.Add(highlight)

        If TypeOf dt Is BridaTor.VM.DataTableSelect Then
            Columns.Add(New DataGridCheckBoxColumn With {
                        .Header = "Print",
                        .Binding = New Binding("Row.SelectedForPrinting") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}})
        End If
        For Each col As System.Data.DataColumn In dt.Columns
            Columns.Add(New DataGridTextColumn With {
                        .Header = col.ColumnName,
                        .Binding = New Binding("[" & col.ColumnName & "]"),
                        .CellStyle = cellStyle})
        Next
        ' The grid sorts a view of its own: the baker finds a row's values by its index in DefaultView.
        ItemsSource = New System.Data.DataView(dt)
    End Sub

End Class
