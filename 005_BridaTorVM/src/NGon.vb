' A regular polygon shape whose side count is kept between 3 and 100 and whose radius is half the
' smaller side of its size. The object subscribes to its own PropertyChanged so that a Size change
' also announces Radius, and Clone detaches the original's subscribers from the copy.
Imports System.Windows
Imports System.ComponentModel
Imports DispatcherHelper = GalaSoft.MvvmLight.Threading.DispatcherHelper
Imports GalaSoft.MvvmLight.Command


Public Class NGon
    Inherits VM.Shape

#Region " Properties "


    Public Overrides ReadOnly Property Type() As String
        Get
            Return "NGon"
        End Get
    End Property
    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property
    Public ReadOnly Property Radius() As Double
        Get
            ' For example, a 200 by 60 size gives a radius of 30.
            Return Math.Min(Size.Width, Size.Height) / 2
        End Get
    End Property


    Private _Sides As Integer = 5
    Public Property Sides() As Integer
        Get
            Return _Sides
        End Get
        Set(ByVal value As Integer)
            ' Values outside 3 to 100, or equal to the current count, are ignored without error;
            ' assigning 2 leaves the count at 5.
            If _Sides = value Or value < 3 Or value > 100 Then Return
            MyBase.Set(_Sides, value)
        End Set
    End Property

#End Region


#Region " Constructors/Initialization "


    Public Sub New()
        MyBase.New()
        AddHandler PropertyChanged,
            Sub(sender, e)
                If e.PropertyName = "Size" Then
                    RaisePropertyChanged("Radius")
                End If
            End Sub
    End Sub

#End Region


#Region " Overrides "


    Public Overrides Function Clone() As Object
        Dim d As NGon = DirectCast(MyBase.Clone(), NGon)
        If PropertyChangedHandler IsNot Nothing Then
            ' Each delegate subscribed to the original is removed from the copy; removing one the
            ' copy doesn't carry does nothing.
            For Each del As [Delegate] In PropertyChangedHandler.GetInvocationList()
                RemoveHandler d.PropertyChanged, DirectCast(del, PropertyChangedEventHandler)
            Next del
        End If
        Return d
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
