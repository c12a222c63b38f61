' Keeps the photos tool in step with the active drawing. Whenever a drawing is attached, it picks
' default label columns from the drawing's data source. Field indices are 1-based positions in
' ColumnNames, with 0 meaning no column, and only fields still at 0 are filled.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports System.Xml.Serialization

Public Class PhotosVM
    Inherits ToolVM
    Public Const ToolContentId As String = "PhotosTool"
    Public Sub New()
        MyBase.New(Nothing, "Photos")
    End Sub
    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Photos")
        ContentId = ToolContentId
    End Sub
    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        If _Drawing IsNot Nothing Then
            AutoSelectNameColumns()
        End If
    End Sub

    Friend Sub AutoSelectNameColumns()
        If _Drawing IsNot Nothing AndAlso _Drawing.DataSource IsNot Nothing Then
            Dim columnNames() As String = _Drawing.DataSource.ColumnNames
            If columnNames IsNot Nothing AndAlso columnNames.Length > 0 Then
                ' Matching is case-insensitive on "name" or "desc". For example, columns ID,
                ' FirstName, Description give Field1 = 2 and Field2 = 3.
                Dim name As String = columnNames.FirstOrDefault(Function(c) c.ToLower.Contains("name") OrElse c.ToLower.Contains("desc"))
                If _Drawing.Field1SelectedIndex = 0 Then
                    If name IsNot Nothing Then
                        _Drawing.Field1SelectedIndex = Array.IndexOf(columnNames, name) + 1
                    Else
                        _Drawing.Field1SelectedIndex = 0
                    End If
                End If
                If _Drawing.Field2SelectedIndex = 0 Then
                    ' Field2 takes the first matching column other than the first match found
                    ' above, even when Field1 already pointed elsewhere.
                    name = columnNames.FirstOrDefault(Function(c) c <> name AndAlso (c.ToLower.Contains("name") OrElse c.ToLower.Contains("desc")))
                    If name IsNot Nothing Then
                        _Drawing.Field2SelectedIndex = Array.IndexOf(columnNames, name) + 1
                    Else
                        _Drawing.Field2SelectedIndex = 0
                    End If
                End If
            End If
        End If
    End Sub

End Class
