Partial Public Class Symbol
    Inherits Shape

    ''' <summary>
    ''' Shared across all Symbol instances, holding one string per SymbolType.
    ''' </summary>
    Private Shared ShapesData As Dictionary(Of SymbolType, String)

    Private _Category As String = "Symbol"

    ''' <summary>
    ''' New symbols default to the five-point star.
    ''' </summary>
    Public Property SymbolType As SymbolType = SymbolType.Five_point_star

End Class
