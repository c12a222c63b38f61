Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports BridaTor.VM

''' <summary>
''' The container of one drawing object on the designer canvas (ItemsControlWithoutCP makes one
''' per object). Its DataContext is the DrawingObject. It is sized from the object's Size and
''' placed by its RenderTransform: a rotation about the object's pivot followed by a translation
''' to its Location. Its template (DesignerItem.xaml) holds the content and the move, resize,
''' rotate and pivot thumbs.
''' </summary>
Public Class DesignerItem
    Inherits ContentControl

    Public Shared ReadOnly DoubleClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("DoubleClick", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DesignerItem))

    ''' <summary>
    ''' Raised when the item is double-clicked with the left button (DesignerCanvas).
    ''' </summary>
    Public Custom Event DoubleClick As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](DoubleClickEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](DoubleClickEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Sub New()
        Focusable = True
        ' ItemsControlWithoutCP sets Content to the drawing object, drawn through its designer
        ' template. Set that way, the content is no logical child, so a click on a thumb keeps the
        ' thumb as its source (DesignerCanvas tells the thumbs apart by it).
        ContentTemplateSelector = New DesignerItemContentTemplateSelector()
        SetBinding(WidthProperty, New Binding("Size.Width"))
        SetBinding(HeightProperty, New Binding("Size.Height"))
        SetBinding(Panel.ZIndexProperty, New Binding("GlobalZOrder") With {.Mode = BindingMode.OneWay})
        SetBinding(VisibilityProperty, New Binding("IsVisible") With {.Converter = New BooleanToVisibilityConverter()})

        ' Built per item: the rotation's angle and centre follow the object (objects without a
        ' Rotation, such as lines, keep 0), the translation follows its Location.
        Dim rt As New RotateTransform()
        BindingOperations.SetBinding(rt, RotateTransform.AngleProperty, New Binding("Rotation") With {.FallbackValue = 0.0})
        BindingOperations.SetBinding(rt, RotateTransform.CenterXProperty, New Binding("PivotX"))
        BindingOperations.SetBinding(rt, RotateTransform.CenterYProperty, New Binding("PivotY"))
        Dim tt As New TranslateTransform()
        BindingOperations.SetBinding(tt, TranslateTransform.XProperty, New Binding("Location.X"))
        BindingOperations.SetBinding(tt, TranslateTransform.YProperty, New Binding("Location.Y"))
        Dim tg As New TransformGroup()
        tg.Children.Add(rt)
        tg.Children.Add(tt)
        RenderTransform = tg
    End Sub

    Public Sub RaiseDoubleClick()
        RaiseEvent DoubleClick(Me, New RoutedEventArgs(DoubleClickEvent, Me))
    End Sub

    ''' <summary>
    ''' A frozen copy of the current placement: child 0 the rotation about the pivot, child 1 the
    ''' translation to the location. The adorners draw their ghosts through it.
    ''' </summary>
    Public Function GetRenderTransformAsClone() As TransformGroup
        Dim tg = CType(RenderTransform, TransformGroup)
        Dim rt = CType(tg.Children(0), RotateTransform)
        Dim tt = CType(tg.Children(1), TranslateTransform)
        Dim copy As New TransformGroup()
        copy.Children.Add(New RotateTransform(rt.Angle, rt.CenterX, rt.CenterY))
        copy.Children.Add(New TranslateTransform(tt.X, tt.Y))
        copy.Freeze()
        Return copy
    End Function

    ''' <summary>
    ''' Rotating about a new pivot would move a rotated object on the canvas. After the pivot has
    ''' moved from LastPivot to (PivotX, PivotY), the location is shifted so that the object stays
    ''' where it was drawn, and the new pivot becomes LastPivot.
    ''' </summary>
    Public Sub AdjustLocationAfterPivotShift(designer As Canvas)
        Dim ro = TryCast(DataContext, RectangularObject)
        If ro Is Nothing Then Return
        Dim newPivot As New Point(ro.PivotX, ro.PivotY)
        Dim oldPivot As New Point(ro.LastPivot.X, ro.LastPivot.Y)
        ' A point p is drawn at R(p - c) + c + L for pivot c: keeping it fixed while c changes
        ' needs L' = L + (R - I)(c' - c).
        Dim shift As Vector = newPivot - oldPivot
        Dim r As New RotateTransform(ro.Rotation)
        Dim rotated As Vector = CType(r.Transform(CType(shift, Point)), Vector)
        ro.Location = New PointClass(ro.Location.X + rotated.X - shift.X, ro.Location.Y + rotated.Y - shift.Y)
        ro.LastPivot = New PointClass(newPivot.X, newPivot.Y)
        designer?.InvalidateArrange()
    End Sub

End Class
