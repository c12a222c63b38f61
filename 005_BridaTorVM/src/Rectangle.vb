Imports System.Windows
Imports System.ComponentModel
Imports GalaSoft.MvvmLight.Command


''' <summary>
''' Shape is similar to controls in that it draws a width and height and always
''' allows resize in that region. Rectangle uses Shape because when it is
''' resized, a CornerRadius can be applied.
''' </summary>
Public Class Rectangle
    Inherits VM.Shape


#Region " Properties "
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Rectangle"
        End Get
    End Property

    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            ' Only Symbol objects accept a category. Every other assignment throws.
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property


    ''' <summary>
    ''' 0 gives square corners. No range is enforced here.
    ''' </summary>
    Private _CornerRadius As Integer = 0
    Public Property CornerRadius() As Integer
        Get
            Return _CornerRadius
        End Get
        Set(ByVal value As Integer)
            [Set](_CornerRadius, value)
        End Set
    End Property

#End Region


#Region " Constructors/Initialization "


    Public Sub New()
        MyBase.New()
    End Sub


#End Region


#Region " Public Methods "


    Public Overrides Function Clone() As Object
        Return DirectCast(MyBase.Clone(), Rectangle)
    End Function


    Public Overrides Function Bake() As DrawingObject
        Return MyBase.Bake()
    End Function

    Public Overrides Function Bake(ByVal drv As System.Data.DataRowView) As DrawingObject
        Return MyBase.Bake(drv)
    End Function

    Public Overrides Function Bake(ByVal values As System.Collections.Generic.Dictionary(Of String, String)) As DrawingObject
        Return MyBase.Bake(values)
    End Function


#End Region

End Class
