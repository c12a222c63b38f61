' Builds a DataGridCellInfo from a tuple of row and column index plus the DataGrid itself, so a
' binding can address one cell. Anything other than such a tuple gives Nothing, and converting
' back throws.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

<ValueConversion(GetType(Tuple(Of DataRowView, Integer)), GetType(DataGridCellInfo))>
Public Class RowColumnToDataGridCellInfoConverter : Implements IMultiValueConverter
    Public Function Convert(value() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        If value(0) Is DependencyProperty.UnsetValue Then Return Nothing
        If TypeOf value(0) Is Tuple(Of DataRowView, Integer) Then
            Dim cell = CType(value(0), Tuple(Of DataRowView, Integer))
            ' The second value must be the DataGrid; the cast throws otherwise.
            Dim grid = CType(value(1), DataGrid)
            ' Item2 is an index into Columns, so a tuple holding 2 picks the third column; an
            ' index past the last column throws.
            Return New DataGridCellInfo(cell.Item1, grid.Columns(cell.Item2))
        Else
            Return Nothing
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
