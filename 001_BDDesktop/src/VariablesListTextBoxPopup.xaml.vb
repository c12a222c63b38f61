' Code-behind for the autocomplete list. It keeps a filter string built from keys typed in the
' list and rebuilds the entries after every change. The entries are system functions, then system
' variables, then the active drawing's data columns, each matched by a case-insensitive substring
' test on the filter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class VariablesListTextBoxPopup
    Inherits UserControl

    Private KC As New KeyConverter

    Private Sub List_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)

        ' Letters, digit keys 1 to 9, and keys whose converted name starts with punctuation add to
        ' the filter. And binds tighter than OrElse, so each range is tested on its own.
        If e.Key >= Input.Key.A AndAlso e.Key <= Input.Key.Z OrElse
                e.Key >= Input.Key.D1 AndAlso e.Key <= Input.Key.D9 OrElse
                Char.IsPunctuation(KC.ConvertToString(e.Key)(0)) Then

            Dim Letter As String = KC.ConvertToString(e.Key)
            ' The converted key name is lowercased; for example Key.A appends "a".
            Me.Filter.Text &= Letter.ToLower
            Me.FillDropDownItems()
            Return

        ElseIf e.Key = Input.Key.Back AndAlso Me.Filter.Text.Length > 0 Then
            Me.Filter.Text = Me.Filter.Text.Remove(Me.Filter.Text.Length - 1, 1)
            Me.FillDropDownItems()
        End If

    End Sub

    Friend Sub FillDropDownItems()

        Me.List.ItemsSource = Nothing
        Dim NewList As New List(Of DropDownItem)

        NewList.AddRange(BridaTor.VM.ExpressionEvaluator.SystemFunctions.
                         Where(Function(x) x.ToLower.Contains(Me.Filter.Text.ToLower)).
                         Select(Function(s) New DropDownItem With {.Type = DropDownItemType.SystemFunction, .Name = s}))

        NewList.AddRange(BridaTor.VM.ExpressionEvaluator.SystemVariables.
                         Where(Function(x) x.ToLower.Contains(Me.Filter.Text.ToLower)).
                         Select(Function(s) New DropDownItem With {.Type = DropDownItemType.SystemVariable, .Name = s}))

        Dim drawing As BridaTor.VM.DrawingVM = BridaTor.VM.ViewModelLocator.Main.ActiveDrawing

        ' With no active drawing, no data source or no columns, only system entries are listed.
        If drawing IsNot Nothing AndAlso
                drawing.DataSource IsNot Nothing AndAlso
                drawing.DataSource.Columns IsNot Nothing Then

            NewList.AddRange(drawing.DataSource.Columns.
                         Where(Function(x) x.Name.ToLower.Contains(Me.Filter.Text.ToLower)).
                         Select(Function(row) New DropDownItem With {.Type = DropDownItemType.DatabaseVariable, .Name = "[@" & row.Name & "]"}))

        End If

        Me.List.ItemsSource = NewList

    End Sub

End Class
