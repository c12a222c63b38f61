''' <summary>
''' Code-behind for a window that has no logic of its own.
''' </summary>
Public Class TestWindow

End Class
