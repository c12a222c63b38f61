' Previews an item during a resize. Instead of a brush, its single child is a ContentControl that
' shows a clone of the item's DrawingObject through DesignerItemContentTemplateSelector at half
' opacity, so the preview can be given a new width and height. The constructor scales the adorner
' layer by zoom, records the original size and the sine and cosine of the item's rotation, and
' adds the adorner to the layer. UpdateTranslation then resizes and shifts the ghost on each drag
' step, and Destroy removes it.
Imports BridaTor.VM
Imports BridaTor.Common

Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents

Public Class ResizeAdorner
    Inherits Adorner

    Protected _Ghost As New ContentControl
    Protected _adornerLayer As AdornerLayer
    Protected _Transform As TransformGroup
    Protected _Pivot As Point

    Dim _leftOffset As Double
    Dim _topOffset As Double
    Dim _OrigWidth As Double
    Dim _OrigHeight As Double
    Dim SinR As Double
    Dim CosR As Double

    Public Sub New(ByVal container As ItemsControl, ByVal visual As FrameworkElement, ByVal sz As Size, ByVal rotation As Double, ByVal pivot As Point, ByVal transform As TransformGroup, ByVal zoom As Double)
        MyBase.New(container)

        _adornerLayer = AdornerLayer.GetAdornerLayer(container)

        Dim lt As New TransformGroup
        lt.Children.Add(New ScaleTransform(zoom, zoom))
        _adornerLayer.RenderTransform = lt

        Me.RenderTransformOrigin = New Point(0.5, 0.5)

        _Transform = transform
        _Pivot = pivot
        ' The visual's DataContext must be a DrawingObject; the ghost shows a clone of it, a
        ' separate object from the item's data.
        _Ghost.Content = (CType(visual.DataContext, DrawingObject)).Clone()
        _Ghost.ContentTemplateSelector = New DesignerItemContentTemplateSelector()
        _Ghost.Width = sz.Width
        _Ghost.Height = sz.Height
        _Ghost.Opacity = 0.5

        _adornerLayer.Add(Me)

        _OrigWidth = sz.Width
        _OrigHeight = sz.Height
        ' Rotation arrives in degrees and is converted to radians once here, for the offset maths
        ' in UpdateTranslation.
        SinR = Math.Sin(rotation * Math.PI / 180)
        CosR = Math.Cos(rotation * Math.PI / 180)
    End Sub

    ''' <summary>
    ''' left and top are the total drag since the start, not a single step, so each call rebuilds
    ''' the size and offset from the original size. Width and height are clamped at 0 when the
    ''' handle passes the opposite edge.
    ''' </summary>
    Public Sub UpdateTranslation(ByVal left As Double, ByVal top As Double, ByVal affectWidth As HorizontalAlignment, ByVal affectHeight As VerticalAlignment)
        _leftOffset = 0
        _topOffset = 0

        Select Case affectWidth
            Case HorizontalAlignment.Left
                _Ghost.Width = Math.Max(0, _OrigWidth - left)
                ' With no rotation, a left-handle drag of 10 gives width W−10 and leftOffset 10,
                ' so the left edge follows the mouse; at 90° the same drag gives leftOffset 5 and
                ' topOffset −5.
                _leftOffset = left * (1 + CosR) / 2
                _topOffset = left * SinR / -2
            Case HorizontalAlignment.Right
                _Ghost.Width = Math.Max(0, _OrigWidth + left)
                ' Without rotation, a right-handle drag leaves the offset at 0, so only the width
                ' grows.
                _leftOffset = left * (1 - CosR) / 2
                _topOffset = left * SinR / 2
        End Select

        Select Case affectHeight
            Case VerticalAlignment.Top
                _Ghost.Height = Math.Max(0, _OrigHeight - top)
                _topOffset += top * (1 + CosR) / 2
                _leftOffset += top * SinR / 2
            Case VerticalAlignment.Bottom
                _Ghost.Height = Math.Max(0, _OrigHeight + top)
                _topOffset += top * (1 - CosR) / 2
                _leftOffset += top * SinR / -2
        End Select

        If TypeOf _Ghost.Content Is Barcode Then
            Dim bc As Barcode = CType(_Ghost.Content, Barcode)
            ' The barcode's geometry was built for the old size, so it is rebuilt at the ghost's
            ' new width and height, which the Integer parameters round to whole units.
            _Ghost.GetVisualDescendent(Of System.Windows.Shapes.Path)().Data = GetBarcodeGeometry(bc.DesignerData, bc.BarcodeType, _Ghost.Width, _Ghost.Height)
        End If

        If _adornerLayer IsNot Nothing Then
            _adornerLayer.Update(Me.AdornedElement)
        End If
    End Sub

    ''' <summary>
    ''' The offset is applied before the item's transform, so it is expressed in the item's own
    ''' unrotated frame.
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As New GeneralTransformGroup()

        Dim tt = New TranslateTransform(_leftOffset, _topOffset)
        result.Children.Add(tt)

        result.Children.Add(_Transform)
        Return result
    End Function

    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        _Ghost.Measure(constraint)
        Return _Ghost.DesiredSize
    End Function

    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        _Ghost.Arrange(New Rect(finalSize))
        Return finalSize
    End Function

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return _Ghost
    End Function

    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return 1
        End Get
    End Property

    Public Sub Destroy()
        _adornerLayer.Remove(Me)
    End Sub


    Private Function GetBarcodeGeometry(data As String, format As ZXing.BarcodeFormat, w As Integer, h As Integer) As Geometry
        If Not String.IsNullOrEmpty(data) Then
            Dim gw As New ZXing.Presentation.BarcodeWriterGeometry() With {.Format = format}
            ' A margin of 0 lets the bars fill the full w by h box.
            gw.Options = New ZXing.Common.EncodingOptions With {.Width = w, .Height = h, .Margin = 0}
            Try
                Return gw.Write(data)
            Catch
                ' Firmly ignore any exceptions
                Return Geometry.Empty
            End Try
        Else
            Return Geometry.Empty
        End If
    End Function

End Class
