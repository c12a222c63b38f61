' ItemsControl of draggable guides, each a ValueByRef(Of Double) that holds the guide's horizontal
' position. A Thumb drag captures the guide at DragStarted and adds each horizontal change to its
' Value in place. A remove button deletes the guide from the DataContext list.
Imports BridaTor.VM
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives

''' <summary>
''' Interaction logic for VGuidelines.xaml
''' </summary>
Partial Public Class VGuidelines
    Inherits ItemsControl

    ''' <summary>
    ''' Gray by default; GuidesLength below defaults to 1000.
    ''' </summary>
    Public Shared ReadOnly GuidesColorProperty As DependencyProperty = DependencyProperty.Register("GuidesColor", GetType(Color), GetType(VGuidelines), New PropertyMetadata(Colors.Gray))

    Public Shared ReadOnly GuidesLengthProperty As DependencyProperty = DependencyProperty.Register("GuidesLength", GetType(Double), GetType(VGuidelines), New PropertyMetadata(1000.0R))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property GuidesColor As Color
        Get
            Return GetValue(GuidesColorProperty)
        End Get
        Set(value As Color)
            SetValue(GuidesColorProperty, value)
        End Set
    End Property

    Public Property GuidesLength As Double
        Get
            Return CType(GetValue(GuidesLengthProperty), [Double])
        End Get
        Set(value As Double)
            SetValue(GuidesLengthProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Value of the guide when its drag began.
    ''' </summary>
    Private _Original As Double
    Private _Guide As ValueByRef(Of Double)

    Private Sub Thumb_DragStarted(sender As System.Object, e As Primitives.DragStartedEventArgs)
        ' The Thumb's DataContext must be the guide's ValueByRef(Of Double).
        _Guide = CType(CType(sender, Thumb).DataContext, ValueByRef(Of Double))
        _Original = _Guide.Value
    End Sub

    ''' <summary>
    ''' Does nothing until a drag has started. The guide object itself is changed, so the list entry
    ''' stays the same.
    ''' </summary>
    Private Sub Thumb_DragDelta(sender As System.Object, e As Primitives.DragDeltaEventArgs)
        If _Guide IsNot Nothing Then
            _Guide.Value += e.HorizontalChange
        End If
    End Sub

    Private Sub RemoveButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' DataContext must be an IList of ValueByRef(Of Double). The click comes from the button in
        ' the guide's template; sender is the guide's Thumb, bound to the guide being removed.
        CType(DataContext, IList(Of ValueByRef(Of Double))).Remove(CType(CType(sender, Thumb).DataContext, ValueByRef(Of Double)))
    End Sub
End Class
