' Tells whether a data grid cell's text contains a search string, ignoring case, for a
' multi-binding that passes the cell first and the search text second. A match also scrolls the
' enclosing grid to the cell's row. ConvertBack just returns Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class SearchValueConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim lRetVal As Boolean = False

        If values(0) IsNot Nothing Then
            Dim lCell = DirectCast(values(0), DataGridCell)
            ' Non-empty content is cast straight to TextBlock; an empty cell gives empty text,
            ' which never matches.
            Dim lText As String = If(lCell.Content Is Nothing, String.Empty, DirectCast(lCell.Content, TextBlock).Text.ToString())
            Dim lFind As String = TryCast(values(1), String)
            If (Not String.IsNullOrEmpty(lText)) AndAlso (Not String.IsNullOrEmpty(lFind)) Then
                ' Both sides are lowered, so cell text "Main Road" matches the search "road".
                lRetVal = lText.ToLower().Contains(lFind.ToLower())
            End If
            If lRetVal Then
                Dim lParent As DependencyObject = VisualTreeHelper.GetParent(lCell)
                ' Walks up the visual tree until a DataGrid is found or the root is passed.
                While lParent IsNot Nothing AndAlso Not TypeOf lParent Is DataGrid
                    lParent = VisualTreeHelper.GetParent(lParent)
                End While
                If lParent IsNot Nothing Then
                    DirectCast(lParent, DataGrid).ScrollIntoView(lCell.DataContext)
                End If
            End If
            Return lRetVal
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
