Partial Public Class Symbol
    Inherits Shape

    ''' <summary>
    ''' Shared across all Symbol instances, holding one string per SymbolType.
    ''' </summary>
    Private Shared ShapesData As Dictionary(Of SymbolType, String)

    Private _Category As String = "Symbol"

    Private _SymbolType As SymbolType = SymbolType.Five_point_star

    ''' <summary>
    ''' New symbols default to the five-point star. A change also announces Data, the outline drawn.
    ''' </summary>
    Public Property SymbolType As SymbolType
        Get
            Return _SymbolType
        End Get
        Set(value As SymbolType)
            If MyBase.Set(Of SymbolType)(_SymbolType, value, propertyName:="SymbolType") Then RaisePropertyChanged("Data")
        End Set
    End Property

    ''' <summary>
    ''' Outlines in path markup on a 100 x 100 box; the view stretches them to Size.
    ''' </summary>
    Shared Sub New()
        ShapesData = New Dictionary(Of SymbolType, String) From {
            {SymbolType.Five_point_star, "M 50,0 L 61.2,34.5 97.6,34.5 68.2,55.9 79.4,90.5 50,69.1 20.6,90.5 31.8,55.9 2.4,34.5 38.8,34.5 Z"},
            {SymbolType.Diamond, "M 50,0 L 100,50 50,100 0,50 Z"},
            {SymbolType.Announcement, "M 0,0 L 100,0 100,70 45,70 20,100 25,70 0,70 Z"},
            {SymbolType.RightAngledTriangle, "M 0,0 L 0,100 100,100 Z"}}
    End Sub

    ''' <summary>
    ''' The outline of the current SymbolType in path markup.
    ''' </summary>
    Public ReadOnly Property Data As String
        Get
            Return ShapesData(SymbolType)
        End Get
    End Property

    Public Overrides ReadOnly Property Type As String
        Get
            Return "Symbol"
        End Get
    End Property

    ''' <summary>
    ''' Symbols are the only drawing objects whose category can be set.
    ''' </summary>
    Public Overrides Property Category As String
        Get
            Return _Category
        End Get
        Set
            MyBase.Set(Of String)(_Category, Value, propertyName:="Category")
        End Set
    End Property

End Class
