' A straight segment defined by the absolute endpoints X1,Y1 and X2,Y2, with derived extents and a
' hit test against rectangles. The positioning members inherited from DrawingObject (Location,
' Size, the pivots and LastPivot) return fixed values and ignore writes, so the endpoints are the
' only geometry. Each endpoint setter also announces the derived width, height and min/max values
' it affects. Clone gives the copy its own stroke brush.
Imports System.Windows
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports GalaSoft.MvvmLight.Threading

Imports GalaSoft.MvvmLight.Command

''' <summary> Primitive drawing objects.</summary>
Public Class Line
    Inherits VM.DrawingObject

#Region " Properties "


    Private _Stroke As Media.Brush = Media.Brushes.Red
    <Browsable(False)>
    Public Property Stroke() As Media.Brush
        Get
            Return _Stroke
        End Get
        Set(ByVal value As Media.Brush)
            MyBase.Set(_Stroke, value)
        End Set
    End Property


    Private _Thickness As Integer = 1
    Public Property Thickness() As Integer
        Get
            Return _Thickness
        End Get
        Set(ByVal value As Integer)
            [Set](_Thickness, value)
        End Set
    End Property


    ''' <summary>
    ''' Created per instance, so lines never share one collection.
    ''' </summary>
    Private _BorderStyle As New Media.DoubleCollection({1.0, 0.0})
    <DisplayName("Border Style")>
    Public Property BorderStyle As Media.DoubleCollection
        Get
            Return _BorderStyle
        End Get
        Set(ByVal value As Media.DoubleCollection)
            [Set](_BorderStyle, value)
        End Set
    End Property


    Private _X1 As Double = 0
    Public Property X1() As Double
        Get
            Return _X1
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_X1, value)
            ' Announces X1 again after [Set], then the values derived from X, which have no
            ' setters of their own; Y1, X2 and Y2 do the same for the values they affect.
            RaisePropertyChanged("X1")
            RaisePropertyChanged("Width")
            RaisePropertyChanged("MinX")
            RaisePropertyChanged("MaxX")
        End Set
    End Property


    Private _Y1 As Double = 0
    Public Property Y1() As Double
        Get
            Return _Y1
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_Y1, value)
            RaisePropertyChanged("Y1")
            RaisePropertyChanged("Height")
            RaisePropertyChanged("MinY")
            RaisePropertyChanged("MaxY")
        End Set
    End Property


    Private _X2 As Double = 100
    Public Property X2() As Double
        Get
            Return _X2
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_X2, value)
            RaisePropertyChanged("X2")
            RaisePropertyChanged("Width")
            RaisePropertyChanged("MinX")
            RaisePropertyChanged("MaxX")
        End Set
    End Property


    Private _Y2 As Double = 100
    Public Property Y2() As Double
        Get
            Return _Y2
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_Y2, value)
            RaisePropertyChanged("Y2")
            RaisePropertyChanged("Height")
            RaisePropertyChanged("MinY")
            RaisePropertyChanged("MaxY")
        End Set
    End Property


    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overrides Property Location As PointClass
        Get
            ' Always (0,0) and a new object on each read, so changing the returned point has no
            ' effect; writes are discarded.
            Return New PointClass(0, 0)
        End Get
        Set(ByVal value As PointClass)
        End Set
    End Property


    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overrides Property Size As SizeClass
        Get
            ' A fixed size, created anew on each read; writes are discarded.
            Return New SizeClass(100000, 100000)
        End Get
        Set(ByVal value As SizeClass)
        End Set
    End Property

    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overrides Property PivotX As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overrides Property PivotY As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    Public ReadOnly Property Width As Double
        Get
            ' Absolute differences, so endpoint order does not matter: X1=100 and X2=20 give Width
            ' 80, MinX 20 and MaxX 100.
            Return Math.Abs(_X2 - _X1)
        End Get
    End Property
    Public ReadOnly Property Height As Double
        Get
            Return Math.Abs(_Y2 - _Y1)
        End Get
    End Property
    Public ReadOnly Property MinX As Double
        Get
            Return Math.Min(_X2, _X1)
        End Get
    End Property
    Public ReadOnly Property MaxX As Double
        Get
            Return Math.Max(_X2, _X1)
        End Get
    End Property
    Public ReadOnly Property MinY As Double
        Get
            Return Math.Min(_Y2, _Y1)
        End Get
    End Property
    Public ReadOnly Property MaxY As Double
        Get
            Return Math.Max(_Y2, _Y1)
        End Get
    End Property

    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overrides Property LastPivot As PointClass
        Get
            Return PointClass.Empty
        End Get
        Set(ByVal value As PointClass)
        End Set
    End Property

#End Region


#Region " Constructors/Initialization "


    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Line"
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

#End Region

#Region " DrawingObject Members "

    Public Overrides Function Clone() As Object
        Dim d As Line = DirectCast(MyBase.Clone(), Line)
        If Stroke IsNot Nothing Then
            ' CheckBeginInvokeOnUI runs the brush clone at once on the UI thread; otherwise the
            ' call is queued there, and the copy's Stroke is replaced only once the UI thread runs
            ' it.
            DispatcherHelper.CheckBeginInvokeOnUI(Sub() d.Stroke = Stroke.Clone())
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

    ''' <summary>
    ''' Tests the segment against each of the four edges of r. A segment lying entirely inside r
    ''' crosses no edge and returns False, as does one that misses r.
    ''' </summary>
    Public Function IntersectsWith(ByVal r As Rect) As Boolean
        Dim p1 As New Point(_X1, _Y1)
        Dim p2 As New Point(_X2, _Y2)
        Return LineSegmentsIntersect(r.TopLeft, r.TopRight, p1, p2) OrElse LineSegmentsIntersect(r.TopRight, r.BottomRight, p1, p2) OrElse LineSegmentsIntersect(r.BottomRight, r.BottomLeft, p1, p2) OrElse LineSegmentsIntersect(r.BottomLeft, r.TopLeft, p1, p2)
    End Function

    ''' <summary>
    ''' Parametric test: s is the crossing's position along p2→p3 and t its position along p0→p1.
    ''' Both must lie in [0,1], so touching an end counts. For example, edge (0,0)→(10,0) against
    ''' (5,-5)→(5,5) gives denominator 100, s = 0.5 and t = 0.5, a crossing at (5,0).
    ''' </summary>
    Private Function LineSegmentsIntersect(ByVal p0 As Point, ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As Boolean
        Dim s1x As Double = p1.X - p0.X
        Dim s1y As Double = p1.Y - p0.Y
        Dim s2x As Double = p3.X - p2.X
        Dim s2y As Double = p3.Y - p2.Y
        ' Parallel or collinear segments make the denominator zero; the resulting NaN or infinity
        ' fails the range check, so they count as not intersecting.
        Dim s As Double = (-s1y * (p0.X - p2.X) + s1x * (p0.Y - p2.Y)) / (-s2x * s1y + s1x * s2y)
        Dim t As Double = (s2x * (p0.Y - p2.Y) - s2y * (p0.X - p2.X)) / (-s2x * s1y + s1x * s2y)
        Return (s >= 0 AndAlso s <= 1 AndAlso t >= 0 AndAlso t <= 1)
    End Function


#End Region

End Class
