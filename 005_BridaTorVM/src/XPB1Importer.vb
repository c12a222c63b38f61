' Reads an XML drawing file and rebuilds it as a DrawingVM for the view-model layer. Import loads
' the root element and copies the drawing size, the data-source query settings and the page setup
' onto the result. It then hands each DrawingObjectBase element to ImportDrawingObject, which
' picks a class from the xsi:type attribute and, for shapes, from MyShapeType.
' ImportDrawingObjectBase fills the properties that all objects share before the type-specific
' fields are read, and small helpers turn packed integer colours, dash style names and font
' strings into WPF brushes, dash arrays and font settings. Any exception raised along this path
' reaches the handler in Import, so one malformed object fails the whole import and the caller
' gets Nothing after an error message.
Imports BridaTor.VM.ViewModelLocator
Imports System.IO
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media

Public Class XPB1Importer
    Implements IFileImporter

    ''' <summary>
    ''' Returns a DrawingVM built from the file at path, or Nothing after showing the error through
    ''' DlgService when opening, loading or parsing throws. Sections missing from the root leave the
    ''' matching parts of the new DrawingVM at the values its constructor gives them.
    ''' </summary>
    Public Function Import(path As String) As DrawingVM Implements IFileImporter.Import
        Try
            Dim retVal As New DrawingVM

            ' The stream is opened read-only and is disposed when the Using block exits, including
            ' through the Return inside it.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)

                Dim xml As XElement = XElement.Load(fs)

                'Drawing Size
                Dim xSize As XAttribute = xml.Attribute("Size")
                If xSize IsNot Nothing Then
                    ' Width and height must be unsigned decimals with a decimal point, read the
                    ' same whatever the culture. If the text does not match,
                    ' the group values are empty, Double.Parse throws, and the import fails.
                    Dim size As Match = Regex.Match(xSize.Value, "{Width=(?<W>((\d*(\.\d+)?)|\d+)), Height=(?<H>((\d*(\.\d+)?)|\d+))}", RegexOptions.ExplicitCapture)
                    retVal.Size.Width = Double.Parse(size.Groups("W").Value, Globalization.CultureInfo.InvariantCulture)
                    retVal.Size.Height = Double.Parse(size.Groups("H").Value, Globalization.CultureInfo.InvariantCulture)
                End If

                'Batch Parameters
                Dim xBatchParams As XElement = xml.Element("BatchParameters")
                If xBatchParams IsNot Nothing Then
                    Dim xProvider As XElement = xBatchParams.Element("Provider")
                    If xProvider IsNot Nothing Then
                        ' Provider, ConnectionString and QueryText are each copied only when
                        ' present, so absent ones keep the DataSource's existing values.
                        retVal.DataSource.SelectedProvider = xProvider.Value
                    End If
                    Dim xConStr As XElement = xBatchParams.Element("ConnectionString")
                    If xConStr IsNot Nothing Then
                        retVal.DataSource.ConnectionString = xConStr.Value
                    End If
                    Dim xQuery As XElement = xBatchParams.Element("QueryText")
                    If xQuery IsNot Nothing Then
                        retVal.DataSource.Query = xQuery.Value
                    End If
                    ' IsQuery becomes True whenever BatchParameters exists, even if none of its
                    ' three child elements do.
                    retVal.DataSource.IsQuery = True
                End If

                'Page Setup
                Dim xPageSetup As XElement = xml.Element("PageSetup")
                If xPageSetup IsNot Nothing Then
                    'Paper Size & Margins
                    Dim xPaperSize As XElement = xPageSetup.Element("PaperSize")
                    If xPaperSize IsNot Nothing Then
                        ' A paper size that does not match the pattern leaves empty group text, so
                        ' Double.Parse throws and the whole import ends in the handler in Import.
                        Dim paperSize As Match = Regex.Match(xPaperSize.Value, "{Width=(?<W>((\d*(\.\d+)?)|\d+)), Height=(?<H>((\d*(\.\d+)?)|\d+))}", RegexOptions.ExplicitCapture)

                        If paperSize.Groups("W") IsNot Nothing Then
                            retVal.PrintSettings.PageWidth = Double.Parse(paperSize.Groups("W").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                        If paperSize.Groups("H") IsNot Nothing Then
                            retVal.PrintSettings.PageHeight = Double.Parse(paperSize.Groups("H").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If

                    'Paper Margins
                    Dim xPaperMargins As XElement = xPageSetup.Element("Margins")
                    If xPaperMargins IsNot Nothing Then
                        ' Margins must be whole numbers. For example, "[Margins Left=100 Right=50
                        ' Top=25 Bottom=25]" sets 100, 50, 25 and 25, while a decimal or negative
                        ' value breaks the match and, through the empty groups, the import.
                        Dim paperMargins As Match = Regex.Match(xPaperMargins.Value, "\[Margins Left=(?<L>\d+) Right=(?<R>\d+) Top=(?<T>\d+) Bottom=(?<B>\d+)]", RegexOptions.ExplicitCapture)

                        If paperMargins.Groups("L") IsNot Nothing Then
                            retVal.PrintSettings.LeftMargin = Double.Parse(paperMargins.Groups("L").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                        If paperMargins.Groups("R") IsNot Nothing Then
                            retVal.PrintSettings.RightMargin = Double.Parse(paperMargins.Groups("R").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                        If paperMargins.Groups("T") IsNot Nothing Then
                            retVal.PrintSettings.TopMargin = Double.Parse(paperMargins.Groups("T").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                        If paperMargins.Groups("B") IsNot Nothing Then
                            retVal.PrintSettings.BottomMargin = Double.Parse(paperMargins.Groups("B").Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If

                    'Landscape Printing
                    Dim xLandscape As XElement = xPageSetup.Element("LandscapePrinting")
                    If xLandscape IsNot Nothing Then
                        ' Any text other than "false", in any letter case and including an empty
                        ' element, turns landscape printing on.
                        retVal.PrintSettings.IsLandscape = xLandscape.Value.ToLower() <> "false"
                    End If
                End If

                'Drawing Objects
                Dim xDrawingObjects As XElement = xml.Element("DrawingObjects")
                If xDrawingObjects IsNot Nothing Then
                    Dim xArrOfDrawingObjectBase As XElement = xDrawingObjects.Element("ArrayOfDrawingObjectBase")
                    If xArrOfDrawingObjectBase IsNot Nothing Then
                        Dim xDrawingObjectBase As IEnumerable(Of XElement) = xArrOfDrawingObjectBase.Elements("DrawingObjectBase")
                        If xDrawingObjectBase IsNot Nothing Then
                            ' Objects are added in document order. ImportDrawingObject returns
                            ' Nothing for types it does not know, and those elements are skipped
                            ' rather than failing the import.
                            For Each x As XElement In xDrawingObjectBase
                                Dim obj As DrawingObject = ImportDrawingObject(x)
                                If obj IsNot Nothing Then
                                    ' A missing Face element or the value "Front" puts the object
                                    ' on the first front layer, and any other value sends it to
                                    ' the first back layer; both layer lists need at least one
                                    ' entry or the index throws.
                                    If x.Element("Face") Is Nothing OrElse x.Element("Face").Value = "Front" Then
                                        retVal.FrontLayers(0).AddDrawingObject(obj)
                                    Else
                                        retVal.BackLayers(0).AddDrawingObject(obj)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                Return retVal
            End Using

        Catch ex As Exception
            DlgService.ShowMessage("The following error occurred while trying to import: " & ex.Message, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps one DrawingObjectBase element to a view-model object, or returns Nothing when the
    ''' xsi:type attribute is absent or names an unknown type or shape. Most fields are read through
    ''' xml.Element(...).Value and parsed with no presence check, so a missing required element or
    ''' an unparsable number throws and ends the whole import in Import.
    ''' </summary>
    Private Function ImportDrawingObject(xml As XElement) As DrawingObject
        If xml.Attribute(xml.GetNamespaceOfPrefix("xsi") + "type") IsNot Nothing Then
            ' The type name is read from the type attribute in the namespace bound to the xsi
            ' prefix in scope on this element.
            Dim xsiType As String = xml.Attribute(xml.GetNamespaceOfPrefix("xsi") + "type").Value
            Select Case xsiType
                Case "Rect"
                    Dim d As Rectangle = ImportDrawingObjectBase(Of Rectangle)(xml)
                    d.BorderThickness = Integer.Parse(xml.Element("BorderThickness").Value)
                    d.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SBorderColor").Value))
                    d.CornerRadius = Integer.Parse(xml.Element("CornerRadius").Value)
                    ' A rectangle gets a horizontal gradient (angle 0) only when
                    ' SGradientStartColor exists and either end colour differs from 16777215;
                    ' otherwise it uses the solid SFillColor.
                    If xml.Element("SGradientStartColor") IsNot Nothing AndAlso (xml.Element("SGradientStartColor").Value <> "16777215" OrElse xml.Element("SGradientEndColor").Value <> "16777215") Then
                        d.Fill = New LinearGradientBrush(ToColor(Integer.Parse(xml.Element("SGradientStartColor").Value)), ToColor(Integer.Parse(xml.Element("SGradientEndColor").Value)), 0)
                    Else
                        d.Fill = ToSolidColorBrush(Integer.Parse(xml.Element("SFillColor").Value))
                    End If
                    Return d

                Case "Line"
                    Dim l As Line = ImportDrawingObjectBase(Of Line)(xml)
                    l.Thickness = Integer.Parse(xml.Element("LineThickness").Value)
                    l.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SLineColor").Value))
                    l.BorderStyle = DashStyleToBorderStyle(xml.Element("BorderStyle").Value)
                    ' The start and end points are given directly here, unlike the Shape form of a
                    ' line below, which derives them from a bounding box.
                    l.X1 = Integer.Parse(xml.Element("StartPoint").Element("X").Value)
                    l.Y1 = Integer.Parse(xml.Element("StartPoint").Element("Y").Value)
                    l.X2 = Integer.Parse(xml.Element("EndPoint").Element("X").Value)
                    l.Y2 = Integer.Parse(xml.Element("EndPoint").Element("Y").Value)
                    Return l

                Case "Label"
                    Dim lbl As Label = ImportDrawingObjectBase(Of Label)(xml)
                    lbl.Text = xml.Element("Text").Value
                    lbl.DesignerText = xml.Element("DesignerText").Value
                    ' DeserializeFont sets the family, the size and any bold, italic or underline
                    ' on the label, and it throws FormatException on a font string it cannot
                    ' match.
                    DeserializeFont(xml.Element("SFont").Value, lbl)
                    ' A label without SBackColor has no background.
                    If xml.Element("SBackColor") IsNot Nothing Then
                        lbl.Fill = ToSolidColorBrush(Integer.Parse(xml.Element("SBackColor").Value))
                    Else
                        lbl.Fill = Nothing
                    End If
                    If xml.Element("Outline") IsNot Nothing Then
                        Dim outline As Boolean = Boolean.Parse(xml.Element("Outline").Value)
                    End If
                    If xml.Element("STextColor") IsNot Nothing Then
                        ' The text colour defaults to black when STextColor is absent.
                        lbl.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("STextColor").Value))
                    Else
                        lbl.Stroke = Brushes.Black
                    End If
                    If xml.Element("TA") IsNot Nothing Then
                        ' TA holds a System.Drawing.ContentAlignment member name, which is split
                        ' into separate vertical and horizontal settings. For example,
                        ' "BottomRight" gives VerticalAlignment.Bottom and TextAlignment.Right,
                        ' and a name that Enum.Parse does not know throws.
                        Dim oldAlignment As System.Drawing.ContentAlignment = CType([Enum].Parse(GetType(System.Drawing.ContentAlignment), xml.Element("TA").Value), System.Drawing.ContentAlignment)
                        Select Case oldAlignment
                            Case System.Drawing.ContentAlignment.TopLeft, System.Drawing.ContentAlignment.TopCenter, System.Drawing.ContentAlignment.TopRight
                                lbl.VerticalAlignment = VerticalAlignment.Top
                            Case System.Drawing.ContentAlignment.MiddleLeft, System.Drawing.ContentAlignment.MiddleCenter, System.Drawing.ContentAlignment.MiddleRight
                                lbl.VerticalAlignment = VerticalAlignment.Center
                            Case System.Drawing.ContentAlignment.BottomLeft, System.Drawing.ContentAlignment.BottomCenter, System.Drawing.ContentAlignment.BottomRight
                                lbl.VerticalAlignment = VerticalAlignment.Bottom
                        End Select
                        Select Case oldAlignment
                            Case System.Drawing.ContentAlignment.TopLeft, System.Drawing.ContentAlignment.MiddleLeft, System.Drawing.ContentAlignment.BottomLeft
                                lbl.TextAlignment = TextAlignment.Left
                            Case System.Drawing.ContentAlignment.TopCenter, System.Drawing.ContentAlignment.MiddleCenter, System.Drawing.ContentAlignment.BottomCenter
                                lbl.TextAlignment = TextAlignment.Center
                            Case System.Drawing.ContentAlignment.TopRight, System.Drawing.ContentAlignment.MiddleRight, System.Drawing.ContentAlignment.BottomRight
                                lbl.TextAlignment = TextAlignment.Right
                        End Select
                    End If
                    Return lbl

                Case "Image"
                    Dim img As Image = ImportDrawingObjectBase(Of Image)(xml)
                    ' A non-empty ImagePath takes priority over ImageBase64, and when both are
                    ' missing or empty, Source keeps its default.
                    If xml.Element("ImagePath") IsNot Nothing AndAlso Not String.IsNullOrEmpty(xml.Element("ImagePath").Value) Then
                        img.Source = xml.Element("ImagePath").Value
                    ElseIf xml.Element("ImageBase64") IsNot Nothing AndAlso Not String.IsNullOrEmpty(xml.Element("ImageBase64").Value) Then
                        img.Source = xml.Element("ImageBase64").Value
                    End If
                    If xml.Element("DesignerImageBase64") IsNot Nothing AndAlso Not String.IsNullOrEmpty(xml.Element("DesignerImageBase64").Value) Then
                        img.DesignerSource = xml.Element("DesignerImageBase64").Value
                    End If
                    ' StretchMode is required, and a value other than Fit, Fill or Clip leaves
                    ' Stretch as the Image constructor set it.
                    Select Case xml.Element("StretchMode").Value
                        Case "Fit"
                            img.Stretch = Stretch.Uniform
                        Case "Fill"
                            img.Stretch = Stretch.Fill
                        Case "Clip"
                            img.Stretch = Stretch.UniformToFill
                    End Select
                    If xml.Element("STransparencyColorRange") IsNot Nothing Then
                        ' The range is written as "hexColour,tolerance". For example, "FF00FF00,
                        ' 40" gives a colour from the hex integer 0xFF00FF00 and a tolerance of
                        ' 40, while a tolerance above 255 or a missing comma throws.
                        Dim parts() As String = xml.Element("STransparencyColorRange").Value.Split(","c)
                        img.TransparencyColor = ToColor(Integer.Parse(parts(0).Trim(), Globalization.NumberStyles.HexNumber))
                        img.TransparencyTolerance = Byte.Parse(parts(1).Trim())
                    End If
                    Return img

                Case "Barcode" 'Just incase this gets saved
                    Dim bcode As Barcode = ImportDrawingObjectBase(Of Barcode)(xml)
                    bcode.Data = xml.Element("Code").Value
                    bcode.DesignerData = xml.Element("DesignerCode").Value
                    ' With no BarcodeType element the type is CODE_128, and an unrecognised name
                    ' leaves the Barcode's own default.
                    If xml.Element("BarcodeType") Is Nothing Then
                        bcode.BarcodeType = BarcodeType.CODE_128
                    Else
                        Select Case xml.Element("BarcodeType").Value
                            Case "Code39"
                                bcode.BarcodeType = BarcodeType.CODE_39
                            Case "Code128"
                                bcode.BarcodeType = BarcodeType.CODE_128
                            Case "CodeUPCA"
                                bcode.BarcodeType = BarcodeType.UPC_A
                            Case "QR"
                                bcode.BarcodeType = BarcodeType.QR_CODE
                            Case "DATA_MATRIX"
                                bcode.BarcodeType = BarcodeType.DATA_MATRIX
                            Case "PDF417"
                                bcode.BarcodeType = BarcodeType.PDF_417
                        End Select
                    End If
                    Return bcode

                Case "Shape"
                    ' Shape objects choose their class from MyShapeType, and an unknown shape name
                    ' returns Nothing so the object is skipped.
                    Select Case xml.Element("MyShapeType").Value
                        Case "Line"
                            Dim l As Line = ImportDrawingObjectBase(Of Line)(xml)
                            l.Thickness = Integer.Parse(xml.Element("BorderThickness").Value)
                            l.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SBorderColor").Value))
                            l.BorderStyle = DashStyleToBorderStyle(xml.Element("BorderStyle").Value)
                            Dim left As Integer = Integer.Parse(xml.Element("Left").Value)
                            Dim top As Integer = Integer.Parse(xml.Element("Top").Value)
                            Dim w As Integer = Integer.Parse(xml.Element("Width").Value)
                            Dim h As Integer = Integer.Parse(xml.Element("Height").Value)
                            ' The line runs from the top-left corner of its bounding box across
                            ' its width and height. For example, Left 10, Top 20, Width 30 and
                            ' Height 0 give a horizontal line from (10,20) to (40,20).
                            l.X1 = left
                            l.Y1 = top
                            l.X2 = left + w
                            l.Y2 = top + h
                            Return l

                        Case "Ellipse"
                            Dim e As Ellipse = ImportDrawingObjectBase(Of Ellipse)(xml)
                            e.BorderThickness = Integer.Parse(xml.Element("BorderThickness").Value)
                            e.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SBorderColor").Value))
                            e.BorderStyle = DashStyleToBorderStyle(xml.Element("BorderStyle").Value)
                            ' Unlike Rect, any SGradientStartColor element selects a gradient
                            ' here, and SGradientEndColor is then required.
                            If xml.Element("SGradientStartColor") IsNot Nothing Then
                                e.Fill = New LinearGradientBrush(ToColor(Integer.Parse(xml.Element("SGradientStartColor").Value)), ToColor(Integer.Parse(xml.Element("SGradientEndColor").Value)), 0)
                            Else
                                e.Fill = ToSolidColorBrush(Integer.Parse(xml.Element("SFillColor").Value))
                            End If
                            Return e

                        Case "Pentagon", "Hexagon", "Octagon", "Triangle"
                            Dim p As NGon = ImportDrawingObjectBase(Of NGon)(xml)
                            p.BorderThickness = Integer.Parse(xml.Element("BorderThickness").Value)
                            p.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SBorderColor").Value))
                            ' BorderStyle is optional for polygons and symbols, and when it is
                            ' absent the object keeps its default dash pattern.
                            If xml.Element("BorderStyle") IsNot Nothing Then
                                p.BorderStyle = DashStyleToBorderStyle(xml.Element("BorderStyle").Value)
                            End If
                            If xml.Element("SGradientStartColor") IsNot Nothing Then
                                p.Fill = New LinearGradientBrush(ToColor(Integer.Parse(xml.Element("SGradientStartColor").Value)), ToColor(Integer.Parse(xml.Element("SGradientEndColor").Value)), 0)
                            Else
                                p.Fill = ToSolidColorBrush(Integer.Parse(xml.Element("SFillColor").Value))
                            End If
                            ' The same MyShapeType value that chose this branch sets the number of
                            ' sides; for example, Hexagon gives 6.
                            Select Case xml.Element("MyShapeType").Value
                                Case "Pentagon"
                                    p.Sides = 5
                                Case "Hexagon"
                                    p.Sides = 6
                                Case "Octagon"
                                    p.Sides = 8
                                Case "Triangle"
                                    p.Sides = 3
                            End Select
                            Return p

                        Case "Star", "Announcement", "RightAngledTriangle"
                            Dim s As Symbol = ImportDrawingObjectBase(Of Symbol)(xml)
                            s.BorderThickness = Integer.Parse(xml.Element("BorderThickness").Value)
                            s.Stroke = ToSolidColorBrush(Integer.Parse(xml.Element("SBorderColor").Value))
                            If xml.Element("BorderStyle") IsNot Nothing Then
                                s.BorderStyle = DashStyleToBorderStyle(xml.Element("BorderStyle").Value)
                            End If
                            If xml.Element("SGradientStartColor") IsNot Nothing Then
                                s.Fill = New LinearGradientBrush(ToColor(Integer.Parse(xml.Element("SGradientStartColor").Value)), ToColor(Integer.Parse(xml.Element("SGradientEndColor").Value)), 0)
                            Else
                                s.Fill = ToSolidColorBrush(Integer.Parse(xml.Element("SFillColor").Value))
                            End If
                            ' Star maps to the five-pointed symbol, and the other two names map to
                            ' symbol types of the same name.
                            Select Case xml.Element("MyShapeType").Value
                                Case "Star"
                                    s.SymbolType = SymbolType.Five_point_star
                                Case "Announcement"
                                    s.SymbolType = SymbolType.Announcement
                                Case "RightAngledTriangle"
                                    s.SymbolType = SymbolType.RightAngledTriangle
                            End Select
                            Return s

                        Case Else
                            Return Nothing
                    End Select
                Case Else
                    Return Nothing
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Turns a dash style name into a DoubleCollection of alternating dash and gap lengths. For
    ''' example, "DashDot" gives 3 on, 3 off, 1 on, 1 off, and unknown names give {1, 0}, the same
    ''' as "Solid": a dash with no gap.
    ''' </summary>
    Private Function DashStyleToBorderStyle(value As String) As DoubleCollection
        Select Case value
            Case "Solid"
                Return New DoubleCollection({1.0, 0.0})
            Case "Dash"
                Return New DoubleCollection({3.0, 3.0})
            Case "Dot"
                Return New DoubleCollection({1.0, 1.0})
            Case "DashDot"
                Return New DoubleCollection({3.0, 3.0, 1.0, 1.0})
            Case "DashDotDot"
                Return New DoubleCollection({3.0, 3.0, 1.0, 1.0, 1.0, 1.0})
            Case Else
                Return New DoubleCollection({1.0, 0.0})
        End Select
    End Function

    Public Shared Sub DeserializeFont(value As String, ByRef lbl As Label)
        Dim m As Match = Regex.Match(value, "^(?<Font>[\w ]+),(?<Size>(\d+(\.\d+)?))(,(?<Style>(R|[BIU]{1,3})))?$", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
        If m.Success Then
            ' With ExplicitCapture the named groups are numbered Font 1, Size 2 and Style 3, so
            ' Groups(3) is the style text; when it is "R", only the family and size are set.
            If m.Groups.Count < 4 OrElse m.Groups(3).Value = "R" Then
                lbl.FontFamily = CType(New FontFamilyConverter().ConvertFromString(m.Groups("Font").Value), FontFamily)
                lbl.FontSize = Single.Parse(m.Groups("Size").Value, Globalization.CultureInfo.InvariantCulture)
            Else
                'convert m.Groups(3).Value to style
                Dim styleFlags As Integer = If(m.Groups(3).Value.IndexOf("B") < 0, 0, 1) Or If(m.Groups(3).Value.IndexOf("I") >= 0, 2, 0) Or If(m.Groups(3).Value.IndexOf("U") >= 0, 4, 0)

                lbl.FontFamily = CType(New FontFamilyConverter().ConvertFromString(m.Groups("Font").Value), FontFamily)
                lbl.FontSize = Single.Parse(m.Groups("Size").Value, Globalization.CultureInfo.InvariantCulture)
                If (styleFlags And 1) = 1 Then
                    lbl.FontWeight = FontWeights.Bold
                End If
                If (styleFlags And 2) = 2 Then
                    lbl.FontStyle = FontStyles.Italic
                End If
                If (styleFlags And 4) = 4 Then
                    lbl.TextDecoration = TextDecorationType.Underline
                End If
            End If
        Else
            Throw New FormatException("Value is not properly formatted.")
        End If
    End Sub

    ''' <summary>
    ''' Unpacks a packed ARGB integer. On a little-endian machine BitConverter returns the bytes
    ''' lowest first, so bytes(3) is alpha and bytes(0) is blue; for example, -16777216 (0xFF000000)
    ''' gives opaque black.
    ''' </summary>
    Private Function ToSolidColorBrush(winFormsColor As Integer) As SolidColorBrush
        Dim bytes As Byte() = BitConverter.GetBytes(winFormsColor)
        Return New SolidColorBrush(Color.FromArgb(bytes(3), bytes(2), bytes(1), bytes(0)))
    End Function

    ''' <summary>
    ''' Uses the same unpacking as ToSolidColorBrush but returns the bare Color, as gradient stops
    ''' and the transparency colour need.
    ''' </summary>
    Private Function ToColor(winFormsColor As Integer) As Color
        Dim bytes As Byte() = BitConverter.GetBytes(winFormsColor)
        Return Color.FromArgb(bytes(3), bytes(2), bytes(1), bytes(0))
    End Function

    ''' <summary>
    ''' Creates T and fills the properties that every imported object shares, after which callers
    ''' set the type-specific fields. Name, ZOrder, IsSelected, IsVisible and IsLocked are required,
    ''' and ZOrder must fit in a Short.
    ''' </summary>
    Private Function ImportDrawingObjectBase(Of T As {DrawingObject, New})(xml As XElement) As T
        Dim d As New T
        d.Name = xml.Element("Name").Value

        'Set Size and Location Variables if d is RectangularObject
        If TypeOf d Is RectangularObject Then
            ' Position, size and rotation are read only for rectangular objects, and the doubles
            ' use the invariant culture, so a decimal point is expected whatever the system
            ' settings.
            d.Location.X = Double.Parse(xml.Element("Left").Value, Globalization.CultureInfo.InvariantCulture)
            d.Location.Y = Double.Parse(xml.Element("Top").Value, Globalization.CultureInfo.InvariantCulture)
            d.Size.Width = Double.Parse(xml.Element("Width").Value, Globalization.CultureInfo.InvariantCulture)
            d.Size.Height = Double.Parse(xml.Element("Height").Value, Globalization.CultureInfo.InvariantCulture)

            'set rotation
            CType(CObj(d), RectangularObject).Rotation = Integer.Parse(xml.Element("Rotation").Value)
        End If

        d.ZOrder = Short.Parse(xml.Element("ZOrder").Value)
        ' Boolean.Parse accepts "True" or "False" in any letter case and throws on anything else,
        ' such as "1".
        d.IsSelected = Boolean.Parse(xml.Element("IsSelected").Value)
        d.IsVisible = Boolean.Parse(xml.Element("IsVisible").Value)
        d.IsLocked = Boolean.Parse(xml.Element("IsLocked").Value)
        Return d
    End Function
End Class
