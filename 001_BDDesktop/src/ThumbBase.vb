' Base class for drag handles on the design canvas. It wires its own drag events to overridable
' handlers. Once its template is applied, it locates the designer item it belongs to, the
' enclosing canvas, the frame's items control, the drawing view model and the bound drawing
' object. Subclasses rely on those fields being filled before a drag begins. The start handler
' records the mouse-down point relative to both the canvas and the item, and resets a flag that
' the delta handler sets. Helpers list the selected, unlocked items and snap a move delta to
' guides.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public MustInherit Class ThumbBase
    Inherits Thumb

    Protected _Designer As Canvas
    Protected _DesignerItem As DesignerItem
    Protected _IC As ItemsControl
    Protected _DVM As BridaTor.VM.DrawingVM
    Protected _DrawingObject As BridaTor.VM.DrawingObject

    Public Sub New()

        AddHandler Me.DragStarted, AddressOf Me.OnDragStarted
        AddHandler Me.DragDelta, AddressOf Me.OnDragDelta
        AddHandler Me.DragCompleted, AddressOf Me.OnDragCompleted

    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' In design mode nothing is resolved, so every field stays Nothing.
        If Not GalaSoft.MvvmLight.ViewModelBase.IsInDesignModeStatic Then

            ' The handle may sit directly in a DesignerItem's template or one level deeper inside
            ' another control's template; both cases are checked before throwing.
            If TypeOf Me.TemplatedParent Is DesignerItem Then
                Me._DesignerItem = CType(Me.TemplatedParent, DesignerItem)
            ElseIf TypeOf Me.TemplatedParent Is Control AndAlso TypeOf CType(Me.TemplatedParent, Control).TemplatedParent Is DesignerItem Then
                Me._DesignerItem = CType(CType(Me.TemplatedParent, Control).TemplatedParent, DesignerItem)
            Else
                Throw New Exception("Cannot find DesignerItem")
            End If

            Me._Designer = Me._DesignerItem.GetVisualAncestor(Of Canvas)()
            Me._IC = Me._DesignerItem.GetVisualAncestor(Of DesignerCanvasFrame).IC
            Me._DVM = CType(Me._Designer.DataContext, BridaTor.VM.DrawingVM)
            Me._DrawingObject = CType(Me.DataContext, BridaTor.VM.DrawingObject)

        End If

    End Sub

    Protected _DragSessionHasDelta As Boolean = False
    Protected MouseDownPos As Point
    Protected MouseDownPosDI As Point

    Protected Overridable Sub OnDragStarted(sender As Object, e As Windows.Controls.Primitives.DragStartedEventArgs)

        If Me._DesignerItem IsNot Nothing AndAlso Not Me._DesignerItem.IsFocused Then
            Me._DesignerItem.Focus()
        End If

        ' Reset for each drag, so a completion handler can tell a plain click from a drag that
        ' moved.
        Me._DragSessionHasDelta = False
        Me.MouseDownPos = Input.Mouse.GetPosition(Me._Designer)
        Me.MouseDownPosDI = Input.Mouse.GetPosition(Me._DesignerItem)

    End Sub

    Protected Overridable Sub OnDragDelta(sender As Object, e As Windows.Controls.Primitives.DragDeltaEventArgs)

        If Not Me._DragSessionHasDelta Then
            Me._DragSessionHasDelta = True
        End If

    End Sub

    Protected Overridable Sub OnDragCompleted(sender As Object, e As Windows.Controls.Primitives.DragCompletedEventArgs)

    End Sub

    Protected Function GetSelectedUnlockedDesignerItems() As IEnumerable(Of DesignerItem)
        ' Each DesignerItem under the canvas must have a DrawingObject as its DataContext, or the
        ' cast throws.
        Return Me._Designer.GetVisualDescendents(Of DesignerItem).Where(Function(di) (CType(di.DataContext, BridaTor.VM.DrawingObject).IsSelected AndAlso Not CType(di.DataContext, BridaTor.VM.DrawingObject).IsLocked))
    End Function

    Protected Function GetNearestGuidelines(delta As Vector) As Vector

        Dim result As Vector = delta

        ' Horizontal guides are matched against Y and vertical guides against X. Example: location
        ' Y 100, delta Y 48 and a guide at 150 leave a gap of 2; if that is within SNAP_THRESHOLD,
        ' the Y delta becomes 50 and the object lands on the guide. The first guide in list order
        ' within range wins, not the closest one.
        Dim HMatch = Me._DVM.HGuides.FirstOrDefault(Function(g) (Math.Abs(g.Value - (Me._DrawingObject.Location.Y + delta.Y))) <= BridaTor.VM.General.SNAP_THRESHOLD)
        Dim VMatch = Me._DVM.VGuides.FirstOrDefault(Function(g) (Math.Abs(g.Value - (Me._DrawingObject.Location.X + delta.X))) <= BridaTor.VM.General.SNAP_THRESHOLD)

        If HMatch IsNot Nothing Then
            'snap to guideline
            result.Y = HMatch.Value - Me._DrawingObject.Location.Y
        End If

        If VMatch IsNot Nothing Then
            'snap to guideline
            result.X = VMatch.Value - Me._DrawingObject.Location.X
        End If

        Return result

    End Function

End Class
