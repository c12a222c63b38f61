' Shows the wait cursor across the application from construction until Dispose, then puts back
' whatever override was there before, so nested Using blocks restore in turn.
Imports System.Windows
Imports System.Windows.Input

Public Class WaitCursor
    Implements IDisposable
    Private _previousCursor As Cursor

    Public Sub New()
        _previousCursor = Mouse.OverrideCursor

        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose

        Mouse.OverrideCursor = _previousCursor
    End Sub
End Class
