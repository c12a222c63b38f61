' Rubber-band rectangle shown during a marquee drag. It is built at the press point, UpdateRect
' moves its far corner on each mouse move and re-renders it, and DesignerCanvas reads StartPoint
' when the drag ends. The outline pen is 1 / zoom thick, so zoom 2 gives 0.5 and zoom 0.5 gives 2.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports BridaTor.VM

Public Class MarqueeAdorner
    Inherits AdornerBase(Of FrameworkElement)

    Dim _zoom As Double
    Private _StartPoint As Point
    Private _EndPoint As Point
    Private _MarqueeSelectionRect As Rect

    Public Sub New(adornedElement As Canvas, mousePosition As Point, zoom As Double)
        MyBase.New(adornedElement)

        ' Start and end coincide, so the rectangle stays empty until UpdateRect runs.
        StartPoint = TranslatePoint(mousePosition, AdornedElement)
        EndPoint = TranslatePoint(mousePosition, AdornedElement)
        Me._zoom = zoom
        Me._adornedElement = adornedElement
        Me._mousePosition = mousePosition
    End Sub

    Public Property StartPoint() As Point
        Get
            Return _StartPoint
        End Get
        Private Set(value As Point)
            _StartPoint = value
        End Set
    End Property


    Public Property EndPoint() As Point
        Get
            Return _EndPoint
        End Get
        Private Set(value As Point)
            _EndPoint = value
        End Set
    End Property

    Public Sub UpdateRect(mousePosition As Point)
        Me.EndPoint = TranslatePoint(mousePosition, AdornedElement)
        Dim startPoint As New Point(Me.StartPoint.X, Me.StartPoint.Y)
        Dim endPoint As New Point(Me.EndPoint.X, Me.EndPoint.Y)
        ' Only when Zoom is exactly 1 are the corners passed through
        ' _adornedElement.TranslatePoint again; at any other zoom they are used as stored.
        If Zoom = 1 Then
            MarqueeSelectionRect = New Rect(_adornedElement.TranslatePoint(startPoint, AdornedElement),
                                            _adornedElement.TranslatePoint(endPoint, AdornedElement))

        Else
            MarqueeSelectionRect = New Rect(startPoint, endPoint)
        End If

        ' InvalidateVisual schedules OnRender, which draws the stored rectangle.
        InvalidateVisual()
    End Sub
    Dim _adornedElement As FrameworkElement
    Dim _mousePosition As Point

    ''' <summary>
    ''' Adorns a single designer item instead of the canvas; both are FrameworkElements.
    ''' </summary>
    Public Sub New(designerItem As DesignerItem, mousePosition As Point, zoom As Double)
        MyBase.New(designerItem)

        StartPoint = designerItem.TranslatePoint(mousePosition, designerItem)
        EndPoint = designerItem.TranslatePoint(mousePosition, designerItem)
        Me._zoom = zoom
        Me._adornedElement = designerItem
        Me._mousePosition = mousePosition
    End Sub

    Public Property Zoom As Double
        Get
            Return _zoom

        End Get
        Set
            _zoom = Value
        End Set
    End Property

    Public Property MarqueeSelectionRect() As Rect
        Get
            Return _MarqueeSelectionRect
        End Get
        Private Set(value As Rect)
            _MarqueeSelectionRect = Value
        End Set
    End Property

    Protected Overrides Sub OnRender(drawingContext As Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawRectangle(Brushes.Transparent, New Pen(Brushes.LightBlue, 1 / _zoom), _MarqueeSelectionRect)
    End Sub
End Class
