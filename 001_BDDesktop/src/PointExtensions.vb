' Formats a Point as "X, Y" to one decimal; (3.14, 2) gives "3.1, 2.0".
Imports System.Windows
Imports Xceed.Wpf.AvalonDock
Imports Xceed.Wpf.AvalonDock.Controls
Imports BridaTor.Controls

Module PointExtensions

    Public Function ToStringSpecial(ByVal p As Point) As String
        Return p.X.ToString("0.0") + ", " + p.Y.ToString("0.0")
    End Function


End Module
