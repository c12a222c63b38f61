' Draws a light blue outline around each selected DrawingObject of the adorned canvas at its
' location and size, using a 10 x 10 box when Size is Nothing, with the pen thinned to 1 / zoom.
' DataContext is read late-bound here, so it must expose Selection and Zoom.
Imports System.Windows
Imports System.Windows.Media
Imports BridaTor.VM

Public Class MultiSelectionAdorner
    Inherits AdornerBase(Of DesignerCanvas)

    Public Sub New(designerCanvas As DesignerCanvas)
        MyBase.New(designerCanvas)
    End Sub

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        Dim selectedItems = AdornedElement.DataContext.Selection.GetItemsOfType(Of DrawingObject)()
        For Each item In selectedItems
            Dim adornerRect = New Rect With {.Location = item.Location.ToPoint, .Size = If(item.Size Is Nothing, New Size(10, 10), New Size(item.Size.Width, item.Size.Height))}
            drawingContext.DrawRectangle(Brushes.Transparent, New Pen(Brushes.LightBlue, 1 / AdornedElement.DataContext.Zoom), adornerRect)
        Next
    End Sub
End Class
