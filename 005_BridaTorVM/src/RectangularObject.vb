' Base for drawing objects placed by a location and a size, with a pivot point used for rotation
' and scale and a rotation angle. SetIsUserTransforming brackets an interactive rotate or pivot
' drag with one PropertyChanging at the start and one PropertyChanged at the end, and hands other
' operations to the base class. Clone gives the copy its own point and size objects, so moving or
' resizing one does not affect the other.
Imports System.ComponentModel

Public MustInherit Class RectangularObject
    Inherits VM.DrawingObject

#Region " Properties "


    ''' <summary>
    ''' Each object starts at 100 by 100, located at (0,0).
    ''' </summary>
    Private _Size As New SizeClass(100, 100)
    Public Overrides Property Size As SizeClass
        Get
            Return _Size
        End Get
        Set(ByVal value As SizeClass)
            MyBase.Set(_Size, value)
        End Set
    End Property


    Private _Location As New PointClass(0, 0)
    <Browsable(False)>
    Public Overrides Property Location As PointClass
        Get
            Return _Location
        End Get
        Set(ByVal value As PointClass)
            MyBase.Set(_Location, value)
        End Set
    End Property

    '' These next properties are used to specify the origin for rotation and scale.

    Private _PivotX As Double = 0
    <Browsable(False)>
    Public Overrides Property PivotX As Double
        Get
            Return _PivotX
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_PivotX, value)
        End Set
    End Property

    Private _PivotY As Double = 0
    <Browsable(False)>
    Public Overrides Property PivotY As Double
        Get
            Return _PivotY
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_PivotY, value)
        End Set
    End Property

    Private _LastPivot As New PointClass()
    Public Overrides Property LastPivot As PointClass
        Get
            Return _LastPivot
        End Get
        Set(ByVal value As PointClass)
            ' Stored directly, with no change notification.
            _LastPivot = value
        End Set
    End Property

    '' Any objects with a size width and height should use this as it is the most common
    Private _Rotation As Double = 0
    Public Property Rotation() As Double
        Get
            Return _Rotation
        End Get
        Set(ByVal value As Double)
            MyBase.Set(_Rotation, value)
        End Set
    End Property

#End Region

#Region " Constructors/Initialization "
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "RectangularObject"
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


#Region " Public Methods "

    Public Overrides Sub SetIsUserTransforming(ByVal transformOperation As ManipulationModes, ByVal value As Boolean)

        ' Repeating the current state does nothing. On start, a pure Rotate raises Changing for
        ' Rotation, and any mode carrying PivotX or PivotY raises Changing for PivotX only. Other
        ' modes go to the base, after which the flag is set here as well.
        If _IsUserTransforming <> value Then
            If Not _IsUserTransforming AndAlso value Then
                If transformOperation = ManipulationModes.Rotate Then
                    RaisePropertyChanging("Rotation")
                ElseIf (transformOperation And ManipulationModes.PivotX) = ManipulationModes.PivotX OrElse (transformOperation And ManipulationModes.PivotY) = ManipulationModes.PivotY Then
                    RaisePropertyChanging("PivotX")
                Else
                MyBase.SetIsUserTransforming(transformOperation, value)
                End If
                _IsUserTransforming = value
            ElseIf _IsUserTransforming AndAlso Not value Then
                If transformOperation = ManipulationModes.Rotate Then
                    ' The flag is cleared before PropertyChanged so listeners see the drag as
                    ' finished.
                    _IsUserTransforming = value
                    RaisePropertyChanged("Rotation")
                ElseIf (transformOperation And ManipulationModes.PivotX) = ManipulationModes.PivotX OrElse (transformOperation And ManipulationModes.PivotY) = ManipulationModes.PivotY Then
                    _IsUserTransforming = value
                    RaisePropertyChanged("PivotX")
                Else
                ' For other modes this branch does not clear the flag itself.
                MyBase.SetIsUserTransforming(transformOperation, value)
                End If
            End If
        End If
    End Sub

    Public Overrides Function Clone() As Object
        Dim d As RectangularObject = DirectCast(MyBase.Clone, RectangularObject)
        ' New Location, Size and LastPivot objects, so the copy never shares the original's; the
        ' pivots are plain values.
        d._Location = _Location.Clone()
        d._Size = _Size.Clone()
        d._PivotX = _PivotX
        d._PivotY = _PivotY
        d._LastPivot = _LastPivot.Clone()
        Return d
    End Function

    Public Overrides Function Bake() As DrawingObject
        Return MyBase.Bake()
    End Function

    Public Overrides Function Bake(ByVal drv As Data.DataRowView) As DrawingObject
        Return MyBase.Bake(drv)
    End Function

    Public Overrides Function Bake(ByVal values As System.Collections.Generic.Dictionary(Of String, String)) As DrawingObject
        Return MyBase.Bake(values)
    End Function

#End Region

End Class
