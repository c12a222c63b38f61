' Abstract base for drawing shapes that adds fill, stroke, border thickness and dash style to a
' rectangular object, passing each change and its property name to the inherited Set helper. A
' handler attached in the constructor turns each "Size" notification into a "Center" notification,
' because Center is computed from Size. Cloning copies the base object, removes the original's
' subscribers from the copy, and then gives the copy its own cloned brushes on the UI thread.
' Baking defers entirely to the base class.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports GalaSoft.MvvmLight.Threading

Public MustInherit Class Shape : Inherits RectangularObject

#Region "Private Field"
    Private _Fill As Brush = New SolidColorBrush(Color.FromArgb(255, 73, 73, 73))
    Private _Stroke As Brush = Brushes.Black
    Private _BorderThickness As Integer = 1
    ''' <summary>
    ''' The dash array {1, 0} means a one-unit dash with a zero gap, so the border draws as a
    ''' continuous line.
    ''' </summary>
    Private _BorderStyle As DoubleCollection = New DoubleCollection(New Double() {1.0, 0.0})
#End Region

    Public Overrides ReadOnly Property Type As String
        Get
            Return "Shape"
        End Get
    End Property

    Public Overrides Property Category As String
        Get
            Return "Drawing Objects"
        End Get
        Set
            ' The setter always throws, and the getter returns the same value for every Shape.
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

#Region "Properites"

    <Browsable(False)>
    Public Property Fill As Brush
        Get
            Return _Fill
        End Get
        Set(value As Brush)
            Me.Set(Of Brush)(_Fill, value, "Fill")
        End Set
    End Property

    <Browsable(False)>
    Public Property Stroke As Brush
        Get
            Return _Stroke
        End Get
        Set(value As Brush)
            Me.Set(Of Brush)(_Stroke, value, "Stroke")
        End Set
    End Property

    <DisplayName("Border Thickness")>
    Public Property BorderThickness As Integer
        Get
            Return _BorderThickness
        End Get
        Set(value As Integer)
            Me.Set(Of Integer)(_BorderThickness, value, "BorderThickness")
        End Set
    End Property

    <DisplayName("Border Style")>
    Public Property BorderStyle As DoubleCollection
        Get
            Return _BorderStyle
        End Get
        Set(value As DoubleCollection)
            Me.Set(Of DoubleCollection)(_BorderStyle, value, "BorderStyle")
        End Set
    End Property
#End Region

#Region "Read-Only Properites"

    Public Sub New()
        ' Center has no setter, so this handler is the only thing that announces its change when
        ' Size is reported.
        AddHandler Me.PropertyChanged, Sub(sender, e)
                                           If e.PropertyName = "Size" Then
                                               Me.RaisePropertyChanged("Center")
                                           End If
                                       End Sub
    End Sub

    Public ReadOnly Property Center As Point
        Get
            ' Center is measured from the shape's own origin, not its position. A 100 by 40 size
            ' gives (50, 20).
            Return New Point(Me.Size.Width / 2, Me.Size.Height / 2)
        End Get
    End Property
#End Region

#Region "Functions"
    Public Overrides Function Clone() As Object
        Dim copy = DirectCast(MyBase.Clone(), Shape)

        ' Each handler in the original's invocation list is removed from the copy, so those
        ' subscribers are not told about the copy's changes.
        If MyBase.PropertyChangedHandler IsNot Nothing Then
            For Each handler In MyBase.PropertyChangedHandler.GetInvocationList()
                RemoveHandler copy.PropertyChanged, DirectCast(handler, PropertyChangedEventHandler)
            Next
        End If

        If Me.Stroke Is Nothing = False Then
            ' CheckBeginInvokeOnUI runs at once on the UI thread but only queues the work from
            ' other threads, so the returned copy may not yet have its cloned Stroke.
            DispatcherHelper.CheckBeginInvokeOnUI(Sub()
                                                      copy.Stroke = Me.Stroke.Clone
                                                  End Sub)
        End If

        If Me.Fill Is Nothing = False Then
            DispatcherHelper.CheckBeginInvokeOnUI(Sub()
                                                      copy.Fill = Me.Fill.Clone
                                                  End Sub)
        End If

        Return copy
    End Function

    ''' <summary>
    ''' These Bake overloads add no behaviour and pass straight through to the base.
    ''' </summary>
    Public Overloads Overrides Function Bake() As DrawingObject
        Return MyBase.Bake()
    End Function

    Public Overloads Overrides Function Bake(drv As DataRowView) As DrawingObject
        Return MyBase.Bake(drv)
    End Function

    Public Overloads Overrides Function Bake(values As Dictionary(Of String, String)) As DrawingObject
        Return MyBase.Bake(values)
    End Function
#End Region
End Class
