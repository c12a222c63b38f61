''' <summary>
''' The designer surface of one drawing: the face-up objects on a DesignerCanvas inside the items
''' control IC, the other side faded behind them while the back is edited, and the vertical
''' guides on top. The thumbs find the frame to reach IC, whose adorner layer shows their ghosts.
''' </summary>
Partial Public Class DesignerCanvasFrame

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
