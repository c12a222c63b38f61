' Draws a regular polygon whose center and radius come from the VM.NGon in its DataContext and
' whose corner count is the Sides dependency property.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes

Public NotInheritable Class NGon
	Inherits Shape

	''' <summary>   Gets or sets the sides. </summary>
	''' <value> The sides. </value>

       Public Property Sides As Integer
           Get
               Return GetValue(SidesProperty)
           End Get
           Set(value As Integer)
               SetValue(SidesProperty, value)
           End Set
       End Property

       Shared Sub New()
           DefaultStyleKeyProperty.OverrideMetadata(GetType(NGon), New FrameworkPropertyMetadata(GetType(NGon)))
       End Sub

       ''' <summary>
       ''' Defaults to 5 sides; AffectsRender makes any change redraw the shape.
       ''' </summary>
       Public Shared ReadOnly SidesProperty As DependencyProperty = DependencyProperty.Register("Sides", GetType(Int32), GetType(NGon), New FrameworkPropertyMetadata(5, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender))

       ''' <summary>   Defines the object. </summary>
       ''' <value> The defining geometry.  </value>

       Protected Overrides ReadOnly Property DefiningGeometry As Geometry
           Get
               ' The DataContext must be a VM.NGon, or the DirectCast fails.
               Dim centerPoint = DirectCast(DataContext, VM.NGon).Center
               Dim radius As Double = DirectCast(DataContext, VM.NGon).Radius

               Dim startPoint = New Point(centerPoint.X + radius * 1.0, centerPoint.Y)
               Dim list = New System.Collections.Generic.List(Of LineSegment)()
               ' Vertex i sits at angle 2πi/Sides on the circle. For example, Sides 4 and radius
               ' 10 around (0,0) give about (10,0), (0,10), (-10,0) and (0,-10). With Sides below
               ' 1, the loop does not run.
               For i = 0 To Sides - 1
                   Dim x = radius * Math.Cos(2 * Math.PI / Sides * i)
                   Dim y = radius * Math.Sin(2 * Math.PI / Sides * i)
                   list.Add(New LineSegment(New Point(centerPoint.X + x, centerPoint.Y + y), True))
               Next
               Dim pathFigureCollection = New List(Of PathFigure)(1)
               Dim pathFigure = New PathFigure(startPoint, list, True)
               pathFigure.IsClosed = True

               pathFigureCollection.Add(pathFigure)
               ' Rotating by -90 degrees about the center moves the first vertex from the right of
               ' the center to straight above it.
               Return New PathGeometry(pathFigureCollection, FillRule.EvenOdd, Nothing) With {
                   .Transform = New RotateTransform(-90, centerPoint.X, centerPoint.Y)
               }

           End Get
       End Property

   End Class
