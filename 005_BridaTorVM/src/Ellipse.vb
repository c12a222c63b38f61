' Ellipse drawing object that adds a fixed type name and category to Shape and passes every Bake
' overload straight to the base. Its copies and its baking therefore behave like those of the
' Shape base.
Imports GalaSoft.MvvmLight.Command
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Xml.Serialization

Public Class Ellipse
    Inherits Shape

#Region "DrawingObject Properties and Methods"

    ''' <summary>
    ''' The cast fails if the base clone is not an Ellipse.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return DirectCast(MyBase.Clone(), Ellipse)
    End Function

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Ellipse"
        End Get
    End Property

    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            ' Setting Category always throws, so every Ellipse reports the same category.
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

    Public Overrides Function Bake() As DrawingObject
        Return MyBase.Bake()
    End Function

    Public Overrides Function Bake(ByVal drv As DataRowView) As DrawingObject
        Return MyBase.Bake(drv)
    End Function

    Public Overrides Function Bake(ByVal values As Dictionary(Of String, String)) As DrawingObject
        Return MyBase.Bake(values)
    End Function

#End Region

End Class
