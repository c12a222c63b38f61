''' <summary>
''' What a print or preview message asks the printer to do.
''' </summary>
Public Class PrintMessageArgs
    Public Property Drawing As DrawingVM
    ''' <summary>
    ''' True prints the drawing as designed, without baking in data rows.
    ''' </summary>
    Public Property DesignerVersion As Boolean
    ''' <summary>
    ''' The page and printer to print to without asking; Nothing shows the print dialog.
    ''' </summary>
    Public Property Settings As System.Drawing.Printing.PageSettings
    Public Property RaiseExceptionOnError As Boolean
End Class
