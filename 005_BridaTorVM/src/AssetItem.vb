' Holds one file or folder path for data binding, raising change notifications through MVVM
' Light's Set for Path, IsFolder and Size but not for Content. The constructor checks that the
' path exists and decides whether it is a folder. For a file it keeps the text and sets Size to
' the bounding box of the rectangles the XML describes. Folders keep an empty Content and an
' unchanged Size.
Imports GalaSoft.MvvmLight.Command
Imports System.Windows
Imports System.Xml.Linq

Public Class AssetItem
    Inherits GalaSoft.MvvmLight.ObservableObject

    Private _Path As String = ""
    Private _IsFolder As Boolean = False
    Private _Content As String = ""
    Private _Size As New SizeClass

    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            Me.Set(Of String)(_Path, value, propertyName:="Path")
        End Set
    End Property
    Public ReadOnly Property Name As String
        Get
            ' Drops both the folder part and the extension, so "C:\a\b.xml" gives "b"; a folder
            ' name loses anything after its last dot.
            Return System.IO.Path.GetFileNameWithoutExtension(_Path)
        End Get
    End Property

    Public Property IsFolder As Boolean
        Get
            Return _IsFolder
        End Get
        Set(value As Boolean)
            Me.Set("IsFolder", _IsFolder, value)
        End Set
    End Property

    Public Property Content As String
        Get
            Return _Content
        End Get
        Set(value As String)
            _Content = value
        End Set
    End Property

    Public Property Size As SizeClass
        Get
            Return _Size
        End Get
        Set(value As SizeClass)
            Me.Set("Size", _Size, value)
        End Set
    End Property

    Public Sub New(itemPath As String)
        If Not IO.Directory.Exists(itemPath) AndAlso Not IO.File.Exists(itemPath) Then Throw New ArgumentException("Specified directory or file does not exist")
        _Path = itemPath

        ' Existence was already checked above, so a path that is not a file is taken to be a
        ' directory.
        _IsFolder = Not IO.File.Exists(itemPath)

        If Not _IsFolder Then
            _Content = IO.File.ReadAllText(Path)

            ' The file must be XML. Each child of the root needs Location/X,Y and
            ' Size/Width,Height in the root's default namespace; a missing element or a non-number
            ' throws here. The numbers are written with a decimal point whatever the culture.
            Dim doc = XElement.Parse(_Content)
            Dim defaultNS = doc.GetDefaultNamespace

            Dim q = From xel In doc.Elements
                    Let L = xel.Element(defaultNS + "Location")
                    Let S = xel.Element(defaultNS + "Size")
                    Let X = Double.Parse(L.Element(defaultNS + "X").Value, Globalization.CultureInfo.InvariantCulture)
                    Let Y = Double.Parse(L.Element(defaultNS + "Y").Value, Globalization.CultureInfo.InvariantCulture)
                    Let W = Double.Parse(S.Element(defaultNS + "Width").Value, Globalization.CultureInfo.InvariantCulture)
                    Let H = Double.Parse(S.Element(defaultNS + "Height").Value, Globalization.CultureInfo.InvariantCulture)
                    Select New Rect(X, Y, W, H)

            ' Width and height span from the smallest left or top to the largest right or bottom
            ' over all children, so rects (0,0,10,5) and (20,10,5,5) give 25 by 15. A root with no
            ' children makes Max throw, and each Max or Min call runs the query again, re-parsing
            ' the numbers.
            _Size.Width = q.Max(Function(r) r.Right) - q.Min(Function(r) r.Left)
            _Size.Height = q.Max(Function(r) r.Bottom) - q.Min(Function(r) r.Top)

        End If

    End Sub

End Class
