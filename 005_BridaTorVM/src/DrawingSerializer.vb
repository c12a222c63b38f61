' Converts a whole DrawingVM, or a list of DrawingObjects, to unindented XML without a declaration
' using DataContractSerializer, and reads such XML back. The shared serializers keep object
' references, so an object reached twice is written once and referred to by id. ImportFromXML can
' optionally rewrite older XML before parsing it. Both import methods return Nothing on any
' failure rather than throwing.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports System.Windows.Media

Public Class DrawingSerializer
    ''' <summary>
    ''' These are the known types the serializers may meet below their declared root types. An
    ''' object of a type not listed here makes serialization fail.
    ''' </summary>
    Private Shared AllObjectTypes As Type() = New Type() {GetType(Label), GetType(Barcode), GetType(Image), GetType(Rectangle), GetType(Shape),
                   GetType(Line), GetType(Ellipse), GetType(NGon), GetType(Symbol), GetType(Magstripe), GetType(PrintSettings),
                   GetType(SolidColorBrush), GetType(LinearGradientBrush), GetType(RadialGradientBrush), GetType(MatrixTransform),
                   GetType(PhotoItem), GetType(DataRowPhotos), GetType(ValueByRef(Of Double)), GetType(List(Of ValueByRef(Of Double))), GetType(Selection)}

    ''' <summary>
    ''' The arguments allow at most 32767 objects in one graph and keep unknown extension data.
    ''' preserveObjectReferences is True, so shared objects are written once with z:Id and later as
    ''' z:Ref.
    ''' </summary>
    Private Shared DSSerializer As New DataContractSerializer(GetType(DrawingVM), AllObjectTypes, Int16.MaxValue, False, True, Nothing)
    ''' <summary>
    ''' This serializer uses the same settings with a list root. It writes the selection and is what
    ''' ImportObjectsFromXML reads with.
    ''' </summary>
    Private Shared DSSerializerForSelection As New DataContractSerializer(GetType(List(Of DrawingObject)), AllObjectTypes, Int16.MaxValue, False, True, Nothing)

    Public Shared Function ExportToXML(drawing As DrawingVM, selectedOnly As Boolean) As String
        Dim xsb As New StringBuilder
        Using sw As New StringWriter(xsb)
            Using xw = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = False, .OmitXmlDeclaration = True})
                If selectedOnly = True Then
                    ' With selectedOnly, only the currently selected objects are written, not the
                    ' DrawingVM that holds them.
                    DSSerializerForSelection.WriteObject(xw, drawing.Selection.CurrentSelection.ToArray())
                Else
                    DSSerializer.WriteObject(xw, drawing)
                End If
                xw.Close()
            End Using
            sw.Close()
        End Using
        Return xsb.ToString()
    End Function

    Public Shared Function ExportToXML(drawingObjects As List(Of DrawingObject)) As String
        Dim xsb As New StringBuilder
        Using sw As New StringWriter(xsb)
            Using xw = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = False, .OmitXmlDeclaration = True})
                ' This serializer is built on each call and does not preserve references. An
                ' object reached twice is written twice, and a cyclic graph makes WriteObject
                ' throw.
                Dim serializer As New DataContractSerializer(GetType(List(Of DrawingObject)), AllObjectTypes, Int16.MaxValue, False, False, Nothing)
                serializer.WriteObject(xw, drawingObjects)
                xw.Close()
            End Using
            sw.Close()
        End Using
        Return xsb.ToString()
    End Function

    ''' <summary>
    ''' A parse error and a deserialization error both end in the same Nothing result.
    ''' </summary>
    Public Shared Function ImportFromXML(xml As String, Optional doErrorRecovery As Boolean = False) As DrawingVM
        Try
            Dim xele As XElement
            If doErrorRecovery Then
                ' This turns a Location whose point fields are written under a System.Windows
                ' namespace into plain X and Y elements, given a z:Id from the match position. For
                ' example, a Location holding _x 10 and _y -2.5 that starts at index 120 becomes
                ' Location z:Id="120" with X 10 and Y -2.5. The z prefix must already be declared
                ' higher up the document, or parsing fails.
                xml = Regex.Replace(xml, "<Location xmlns:[\w\d]+=""http://schemas\.datacontract\.org/2004/07/System\.Windows"">\s*<[\w\d]+:_x>(?<X>[\d.-]+)</[\w\d]+:_x>\s*<[\w\d]+:_y>(?<Y>[\d.-]+)</[\w\d]+:_y>\s*</Location>",
                Function(m) "<Location z:Id=""" & m.Index.ToString() & """>" & "<X>" & m.Groups("X").Value & "</X>" & "<Y>" & m.Groups("Y").Value & "</Y>" & "</Location>")
                ' Size is rewritten the same way, but the pattern only matches when _height comes
                ' before _width.
                xml = Regex.Replace(xml, "<Size xmlns:[\w\d]+=""http://schemas\.datacontract\.org/2004/07/System\.Windows"">\s*<[\w\d]+:_height>(?<H>[\d.-]+)</[\w\d]+:_height>\s*<[\w\d]+:_width>(?<W>[\d.-]+)</[\w\d]+:_width>\s*</Size>",
                    Function(m) "<Size z:Id=""" & m.Index.ToString() & """>" & "<Height>" & m.Groups("H").Value & "</Height>" & "<Width>" & m.Groups("W").Value & "</Width>" & "</Size>")
                ' These plain text replacements apply wherever the text occurs, including inside
                ' string values stored in the drawing.
                xml = xml.Replace("<BarcodeType>Code128</BarcodeType>", "<BarcodeType>CODE_128</BarcodeType>")
                xml = xml.Replace("AALayersInternal", "Layers")
                xml = xml.Replace("AAChildrenInternal", "Children")
                xml = xml.Replace("<ParentID>00000000-0000-0000-0000-000000000000</ParentID>", "<ParentID i:nil=""true"" />")

                xele = XElement.Parse(xml)

                ' Each CornerRadius takes the value of the element nested in it.
                Dim list = xele.Descendants(xele.GetDefaultNamespace() + "CornerRadius").ToList()
                ' DirectCast throws if a CornerRadius's first node is not an element, and the
                ' import then returns Nothing.
                For Each item In list
                    item.Value = DirectCast(item.FirstNode, XElement).Value
                Next
            Else
                xele = XElement.Parse(xml)
            End If


            ' The reader is built from the possibly rewritten tree rather than the raw string.
            Using reader As XmlReader = xele.CreateReader()
                Return DirectCast(DSSerializer.ReadObject(reader), DrawingVM)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No recovery rewriting is applied here. Malformed XML, or a root that is not the list
    ''' contract, yields Nothing.
    ''' </summary>
    Public Shared Function ImportObjectsFromXML(xml As String) As List(Of DrawingObject)
        Try
            Dim xele = XElement.Parse(xml)
            Return DirectCast(DSSerializerForSelection.ReadObject(xele.CreateReader()), List(Of DrawingObject))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
