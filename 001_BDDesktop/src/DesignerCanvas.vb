' Drawing surface for the DrawingVM held in DataContext. It paints the page area, turns mouse
' presses into selection changes or a marquee, and turns a finished marquee into a new object from
' the toolbox's selected tool. Each mouse move is pushed into the view model through
' MousePositionProperty, and arrow keys move the selection through MoveSelectionByOffsetCommand.
' Drops of image files, text files or DragObject data add objects centred on the drop point.
' Messenger messages reach every canvas, so the AddObject handler and marquee completion first
' check that their view model is the ActiveDrawing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.IO
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.VM
Imports BridaTor.Common

Public Class DesignerCanvas
    Inherits Canvas

    ''' <summary>
    ''' Set when a press lands outside any DesignerItem and cleared on mouse up or mouse leave;
    ''' while it is set, mouse moves resize the marquee.
    ''' </summary>
    Private _SelectionAdorner As MarqueeAdorner

    ''' <summary>
    ''' The change callback copies each new value into the DrawingVM's MousePosition, so the view
    ''' model tracks the pointer in canvas coordinates.
    ''' </summary>
    Public Shared ReadOnly MousePositionProperty As DependencyProperty = DependencyProperty.Register("MousePosition", GetType(Point), GetType(DesignerCanvas), New PropertyMetadata(New Point(0, 0),
                                                                                                                                                                        Sub(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
                                                                                                                                                                            CType(CType(sender, DesignerCanvas).DataContext, DrawingVM).MousePosition = CType(e.NewValue, Point)
                                                                                                                                                                        End Sub))
    Public Property MousePosition As Point
        Get
            Return CType(GetValue(MousePositionProperty), Point)
        End Get
        Set(value As Point)
            SetValue(MousePositionProperty, value)
        End Set
    End Property
    Protected Overrides Sub OnRender(dc As Media.DrawingContext)
        MyBase.OnRender(dc)
        Dim VM = TryCast(DataContext, DrawingVM)
        If VM IsNot Nothing Then
            ' The page is VM.Size drawn from the canvas origin as 80% opaque white with a dotted
            ' 1-unit black border; child elements render above it.
            dc.DrawRectangle(New Media.SolidColorBrush(Media.Colors.White) With {.Opacity = 0.8},
                             New Media.Pen(Media.Brushes.Black, 1) With {.DashStyle = Media.DashStyles.Dot},
                             New Rect(0, 0, VM.Size.Width, VM.Size.Height))
         End If
    End Sub

    Public Sub New()
        AllowDrop = True
        ' Each time a canvas is constructed, the system clipboard is cleared.
        Clipboard.Clear()
        ' Me is the recipient, and each canvas registers on its own, so one AddObject message
        ' reaches every open canvas and only the one for the active drawing acts on it.
        Messenger.Default.Register(Of ApplicationMessage(Of DrawingObject))(Me,
                                     Sub(d As ApplicationMessage(Of DrawingObject))
                                         If d.Message = ApplicationMessageType.AddObject Then
                                             Dim VM = TryCast(DataContext, DrawingVM)
                                             If ViewModelLocator.Main.ActiveDrawing Is VM Then
                                                 If TypeOf d.Content Is RectangularObject Then
                                                     Dim o = CType(d.Content, RectangularObject)
                                                     ' Centres the object on the page: an 800 x 600 page
                                                     ' and a 100 x 50 object give location (350, 275);
                                                     ' Math.Max pins an object larger than the page to 0.
                                                     o.Location.X = Math.Max(0, (VM.Size.Width - d.Content.Size.Width) / 2)
                                                     o.Location.Y = Math.Max(0, (VM.Size.Height - d.Content.Size.Height) / 2)
                                                 End If
                                                 ' Add, select, then save state, so the saved state
                                                 ' already holds the new object, labelled with its
                                                 ' name plus added.
                                                 VM.AddDrawingObjectCommand.Execute(New Tuple(Of DrawingObject, Boolean)(d.Content, True))
                                                 VM.Selection.SelectItem(d.Content)
                                                 VM.SaveStateAndMarkDirty(Nothing, "", d.Content.Name + " added")
                                                 Cursor = Cursors.Arrow
                                             End If
                                         ElseIf d.Message = ApplicationMessageType.Pan Then
                                             ' Pan only changes the cursor here; CancelDrawing
                                             ' below restores the arrow.
                                             Cursor = Cursors.Cross
                                         End If
                                     End Sub)

        Messenger.Default.Register(Of ApplicationMessage)(Me,
                                     Sub(d As ApplicationMessage)
                                         If d.Content = ApplicationMessageType.CancelDrawing Then
                                             Cursor = Cursors.Arrow
                                         End If
                                     End Sub)

    End Sub
    Public Sub New(vm As DrawingVM)
        ' MyClass.New runs the parameterless constructor first, so the messenger registrations
        ' exist before the view model is attached.
        MyClass.New()
        DataContext = vm
    End Sub


    ''' <summary>
    ''' This is the preview (tunnelling) handler, so it sees the click before the item does. Locked
    ''' items are ignored. A click whose source is not inside a DesignerItem template starts a
    ''' marquee instead. The canvas takes the keyboard focus, so the arrow keys reach it.
    ''' </summary>
    Protected Overrides Sub OnPreviewMouseDown(e As Input.MouseButtonEventArgs)
        MyBase.OnPreviewMouseDown(e)
        Focus()
        Dim VM = CType(DataContext, DrawingVM)
        If TypeOf e.Source Is FrameworkElement Then
            ' Template parts such as thumbs report the DesignerItem as their TemplatedParent,
            ' which is how a press on any part is traced to its item and its DrawingObject.
            If TypeOf CType(e.Source, FrameworkElement).TemplatedParent Is DesignerItem Then
                Dim di = CType(CType(e.Source, FrameworkElement).TemplatedParent, DesignerItem)
                Dim dro = CType(di.DataContext, DrawingObject)
                If Not dro.IsLocked Then
                    If TypeOf e.Source Is Controls.RotateThumb Then
                        ' A press on the rotate thumb never toggles: it only selects an unselected
                        ' item, so an existing selection is kept for the rotation.
                        If Not dro.IsSelected AndAlso Not dro.IsLocked Then
                            VM.Selection.SelectItem(dro)
                        End If
                    Else
                        ' Ctrl or Shift toggles the item in the selection; a plain press selects
                        ' an unselected item, and a plain press on an already selected item
                        ' changes nothing.
                        If (Input.Keyboard.Modifiers And (Input.ModifierKeys.Control Or Input.ModifierKeys.Shift)) <> 0 Then
                            If dro.IsSelected Then
                                VM.Selection.Remove(dro)
                            Else
                                VM.Selection.Add(dro)
                            End If
                        ElseIf Not dro.IsSelected AndAlso Not dro.IsLocked Then
                            VM.Selection.SelectItem(dro)
                        End If

                        ' A second left press within the system double-click time gives ClickCount
                        ' 2 and raises the item's double-click event.
                        If e.ChangedButton = Input.MouseButton.Left AndAlso e.ClickCount = 2 Then
                            di.RaiseDoubleClick()
                        End If
                    End If
                End If
            Else
                ' The marquee is anchored at the press point in canvas coordinates and keeps the
                ' current zoom for its pen width; a source that is not a FrameworkElement starts
                ' nothing.
                _SelectionAdorner = New MarqueeAdorner(Me, e.GetPosition(Me), VM.Zoom)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An arrow key moves the selection one device-independent pixel that way, one undo step per
    ''' press. With nothing selected the key is left to the scroll viewer.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As Input.KeyEventArgs)
        MyBase.OnKeyDown(e)
        Dim offset As Point
        Select Case e.Key
            Case Key.Left : offset = New Point(-1, 0)
            Case Key.Right : offset = New Point(1, 0)
            Case Key.Up : offset = New Point(0, -1)
            Case Key.Down : offset = New Point(0, 1)
            Case Else : Exit Sub
        End Select
        Dim VM = CType(DataContext, DrawingVM)
        If VM.MoveSelectionByOffsetCommand.CanExecute(offset) Then
            VM.MoveSelectionByOffsetCommand.Execute(offset)
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As Input.MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' SetCurrentValue changes the value without removing any binding on MousePosition; the
        ' change callback then forwards it to the view model.
        SetCurrentValue(MousePositionProperty, e.GetPosition(Me))
        If _SelectionAdorner IsNot Nothing Then
            _SelectionAdorner.UpdateRect(e.GetPosition(Me))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As Input.MouseEventArgs)
        MyBase.OnMouseLeave(e)
        If _SelectionAdorner IsNot Nothing Then
            ' Leaving the canvas in the middle of a drag completes the marquee at the leave point,
            ' just as a release would.
            AdornerSelectionCompleted(New Rect(_SelectionAdorner.StartPoint, e.GetPosition(Me)))
            Dim layer = AdornerLayer.GetAdornerLayer(Me)
            If layer IsNot Nothing Then
                layer.Remove(_SelectionAdorner)
                layer.Update()
            End If
            _SelectionAdorner = Nothing
        End If

    End Sub

    Protected Overrides Sub OnMouseUp(e As Input.MouseButtonEventArgs)
        MyBase.OnMouseUp(e)
        If _SelectionAdorner IsNot Nothing Then
            ' A Rect built from two points spans both, with Left <= Right and Top <= Bottom
            ' whichever way the drag went.
            AdornerSelectionCompleted(New Rect(_SelectionAdorner.StartPoint, e.GetPosition(Me)))
            Dim layer = AdornerLayer.GetAdornerLayer(Me)
            If layer IsNot Nothing AndAlso _SelectionAdorner IsNot Nothing Then
                layer.Remove(_SelectionAdorner)
                layer.Update()
            Else
                Debugger.Break()
            End If
            _SelectionAdorner = Nothing
        End If
    End Sub

    Private Sub AdornerSelectionCompleted(r As Rect)
        ' A marquee creates something only when a toolbox tool is selected; otherwise the box is
        ' discarded and the selection is left as it was.
        If ViewModelLocator.Main.ToolBox.SelectedTool IsNot Nothing Then
            Dim VM = CType(DataContext, DrawingVM)
            If ViewModelLocator.Main.ActiveDrawing Is VM Then
                ' topLeft and bottomRight are the box's corners, whichever way the user dragged. For
                ' example, dragging from (50,40) to (10,10) gives location (10,10) and size 40 x
                ' 30.
                Dim topLeft As New Point(Math.Min(r.Left, r.Right), Math.Min(r.Top, r.Bottom))
                Dim bottomRight As New Point(Math.Max(r.Left, r.Right), Math.Max(r.Top, r.Bottom))
                ' The new object comes from the selected tool and is placed by the dragged box
                ' below; an object that is neither rectangular nor a line keeps its own position.
                Dim newObject = ViewModelLocator.Main.ToolBox.GetSelectedToolClone()
                If TypeOf newObject Is RectangularObject Then
                    Dim ro = CType(newObject, RectangularObject)
                    ro.Location = PointClass.FromPoint(topLeft)
                    ro.Size.Width = bottomRight.X - topLeft.X
                    ro.Size.Height = bottomRight.Y - topLeft.Y
                ElseIf TypeOf newObject Is Line Then
                    Dim lin = CType(newObject, Line)
                    ' The line takes r's corners, so it runs from the box's top-left to its
                    ' bottom-right corner: a drag from (50, 40) to (10, 10) gives a line from (10,
                    ' 10) to (50, 40).
                    lin.X1 = r.Left
                    lin.Y1 = r.Top
                    lin.X2 = r.Right
                    lin.Y2 = r.Bottom
                End If
                VM.AddDrawingObjectCommand.Execute(New Tuple(Of DrawingObject, Boolean)(newObject, True))
                VM.SaveStateAndMarkDirty(Nothing, "", newObject.Name + " added")
                VM.Selection.SelectItem(newObject)
                Cursor = Cursors.Arrow
                ' With the tool cleared, the next drag on empty canvas creates nothing until a
                ' tool is chosen again.
                ViewModelLocator.Main.ToolBox.SelectedTool = Nothing
            End If
        End If
    End Sub

    Protected Overrides Sub OnDrop(e As DragEventArgs)
        MyBase.OnDrop(e)
        Dim src As DragObject = Nothing
        If e.Data.GetFormats().Contains("FileDrop") Then
            ' Only the first dropped file is used. The extension is compared exactly as written,
            ' so .PNG or .jpeg matches neither list and the drop is ignored.
            Dim fileName = CType(e.Data.GetData("FileDrop"), String())(0)
            If {".png", ".bmp", ".jpg", ".gif"}.Contains(Path.GetExtension(fileName)) Then
                src = New DragObject With {.DrawingObject = New BridaTor.VM.Image With {.Source = fileName, .DesignerSource = fileName}}
            ElseIf Path.GetExtension(fileName) = ".txt" Then
                Dim txt = File.ReadAllText(fileName)
                src = New DragObject With {.DrawingObject = New BridaTor.VM.Label With {.Text = txt, .DesignerText = txt}}
            End If
        Else
            ' Other data is read as a DragObject; TryCast gives Nothing for anything else, and the
            ' drop then does nothing.
            src = TryCast(e.Data.GetData(GetType(DragObject)), DragObject)
        End If

        If src IsNot Nothing Then
            Dim p As Point = e.GetPosition(Me)

            If TypeOf src.DrawingObject Is RectangularObject Then
                Dim o = CType(src.DrawingObject, RectangularObject)
                ' Centres the object on the drop point: dropping an 80 x 40 object at (200, 100)
                ' gives location (160, 80). Nothing is clamped, so near an edge the location can
                ' be negative.
                o.Location.X = p.X - src.DrawingObject.Size.Width / 2
                o.Location.Y = p.Y - src.DrawingObject.Size.Height / 2
            ElseIf TypeOf src.DrawingObject Is Line Then
                Dim l = CType(src.DrawingObject, Line)
                ' The line is moved, not reshaped: X1 and Y1 go half of Width and Height up and
                ' left of the drop point, and X2 and Y2 keep the original offset dw, dh from them.
                Dim dw = l.X2 - l.X1
                Dim dh = l.Y2 - l.Y1
                l.X1 = p.X - l.Width / 2
                l.Y1 = p.Y - l.Height / 2
                l.X2 = l.X1 + dw
                l.Y2 = l.Y1 + dh
            End If

            Dim VM As DrawingVM = DataContext
            VM.AddDrawingObjectCommand.Execute(New Tuple(Of DrawingObject, Boolean)(src.DrawingObject, True))
            VM.Selection.SelectItem(src.DrawingObject)
            VM.SaveStateAndMarkDirty(Nothing, "", src.DrawingObject.Name + " added")
            ViewModelLocator.Main.ToolBox.SelectedTool = Nothing
            ' Focus returns to the canvas, so arrow keys then move the dropped object, which is
            ' now selected.
            Focus()
            e.Handled = True
        End If


    End Sub

End Class
