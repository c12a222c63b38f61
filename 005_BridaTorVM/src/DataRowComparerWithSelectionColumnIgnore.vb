' Compares and hashes DataRows by their item values, treating the SelectedForPrinting column as
' False whenever it is set. This means a row's selection state never affects its hash or equality.
' GetHashCode hashes one string joined from the values, while the DataRow overload of Equals
' compares the values element by element.
Imports System.Data
Imports System.Linq

''' <summary>
''' Used by SQLite/FlatDataFile/XLSX reader to know if a row is new or exists in dataview
''' The dataview is used to indicate selection state in datagrid
''' </summary>
Public Class DataRowComparerWithSelectionColumnIgnore

    ''' <summary>
    ''' Values are joined with no separator, so rows ("ab","c") and ("a","bc") give the same hash.
    ''' This only causes collisions, because Equals still compares element-wise.
    ''' </summary>
    Public Overloads Function GetHashCode(row As DataRow) As Integer
        ' Only a True flag needs rewriting, because a False flag already equals the normalized
        ' value.
        If row.Table.Columns.Contains("SelectedForPrinting") AndAlso CBool(row("SelectedForPrinting")) = True Then
            Dim newArray = CType(row.ItemArray.Clone(), Object())
            newArray(row.Table.Columns.IndexOf("SelectedForPrinting")) = False
            Return (String.Join("", newArray)).GetHashCode()
        Else
            Return (String.Join("", row.ItemArray)).GetHashCode()
        End If
    End Function

    ''' <summary>
    ''' Normalizes both sides the same way GetHashCode does, so rows that differ only in selection
    ''' compare equal and also hash alike.
    ''' </summary>
    Public Overloads Function Equals(leftRow As DataRow, rightRow As DataRow) As Boolean
        Dim leftArray As Object(), rightArray As Object()

        If leftRow.Table.Columns.Contains("SelectedForPrinting") AndAlso CBool(leftRow("SelectedForPrinting")) = True Then
            leftArray = CType(leftRow.ItemArray.Clone(), Object())
            leftArray(leftRow.Table.Columns.IndexOf("SelectedForPrinting")) = False
        Else
            leftArray = CType(leftRow.ItemArray.Clone(), Object())
        End If

        If rightRow.Table.Columns.Contains("SelectedForPrinting") AndAlso CBool(rightRow("SelectedForPrinting")) = True Then
            rightArray = CType(rightRow.ItemArray.Clone(), Object())
            rightArray(rightRow.Table.Columns.IndexOf("SelectedForPrinting")) = False
        Else
            rightArray = CType(rightRow.ItemArray.Clone(), Object())
        End If

        ' SequenceEqual uses each element's Equals. An Integer 5 and a Long 5 therefore differ
        ' here, even though their joined strings hash the same.
        Return leftArray.SequenceEqual(rightArray)
    End Function

    ''' <summary>
    ''' Falls back to plain Object.Equals with no normalization of the selection column.
    ''' </summary>
    Public Overloads Function Equals(objA As Object, objB As Object) As Boolean
        Return Object.Equals(objA, objB)
    End Function
End Class
