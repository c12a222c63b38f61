Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common

''' <summary>
''' The toolbox pane: the drawing objects the user can place, and the one chosen to draw next.
''' </summary>
Public Class ToolBoxVM
    Inherits ToolVM

    Public Const ToolContentId As String = "ToolBoxTool"

    ''' <summary>
    ''' tools are the objects the palette offers; Nothing offers one of each kind.
    ''' </summary>
    Public Sub New(mainVM As MainWindowVM, tools As IEnumerable(Of DrawingObject))
        MyBase.New(mainVM, "Toolbox")
        ContentId = ToolContentId
        Me.Tools = If(tools, New DrawingObject() {New Label(), New Rectangle(), New Ellipse(), New NGon(), New Symbol(), New Line(), New Image(), New Barcode(), New Magstripe()}).ToList()

        ' The toolbox sends the tool under the pointer with the "SelectTool" token.
        Messenger.Default.Register(Of Tuple(Of String, Object))(Me, "SelectTool", Sub(m) SelectedTool = CType(m.Item2, Tuple(Of DrawingObject, Boolean)).Item1)
        Messenger.Default.Register(Of ApplicationMessage)(Me, Sub(m)
                                                                  If m.Content = ApplicationMessageType.CancelDrawing Then SelectedTool = Nothing
                                                              End Sub)
    End Sub

    Public ReadOnly Property Tools As List(Of DrawingObject)

    Private _SelectedTool As DrawingObject
    ''' <summary>
    ''' The object the next drag on the canvas creates; Nothing when no tool is chosen.
    ''' </summary>
    Public Property SelectedTool As DrawingObject
        Get
            Return _SelectedTool
        End Get
        Set(value As DrawingObject)
            [Set](Of DrawingObject)(_SelectedTool, value, propertyName:="SelectedTool")
        End Set
    End Property

    ''' <summary>
    ''' A new copy of the selected tool to place on a drawing, or Nothing.
    ''' </summary>
    Public Function GetSelectedToolClone() As DrawingObject
        Return _SelectedTool?.DeepCopy()
    End Function
End Class
