' Supplies the data for a color picker: a list of named WPF colors ordered by hue that also takes
' custom colors, the entry type holding each color's name, lowercase space-free name and hue, and
' a converter from a Boolean to one of two group captions. KnownColors builds and sorts its
' entries once in its constructor, and afterwards only appends or removes custom entries. Because
' a plain List raises no change notifications, those two methods raise a blanket PropertyChanged
' instead. A separate observable point class converts to and from the WPF Point structure.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class KnownColors : Inherits List(Of KnownColor)
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Entries are added in no meaningful order, and the sort at the end makes hue the only order.
    ''' For example, Red has hue 0, Orange (255, 165, 0) has 60 × 165 / 255, about 38.8, and Blue
    ''' has 240, so they end up in that order.
    ''' </summary>
    Public Sub New()
        Me.Add(New KnownColor("Transparent", Colors.Transparent))
        Me.Add(New KnownColor("Alice Blue", Colors.AliceBlue))
        Me.Add(New KnownColor("Pale Goldenrod", Colors.PaleGoldenrod))
        Me.Add(New KnownColor("Orchid", Colors.Orchid))
        Me.Add(New KnownColor("Orange Red", Colors.OrangeRed))
        Me.Add(New KnownColor("Orange", Colors.Orange))
        Me.Add(New KnownColor("Olive Drab", Colors.OliveDrab))
        Me.Add(New KnownColor("Olive", Colors.Olive))
        Me.Add(New KnownColor("Old Lace", Colors.OldLace))
        Me.Add(New KnownColor("Navy", Colors.Navy))
        Me.Add(New KnownColor("Navajo White", Colors.NavajoWhite))
        Me.Add(New KnownColor("Moccasin", Colors.Moccasin))
        Me.Add(New KnownColor("Misty Rose", Colors.MistyRose))
        Me.Add(New KnownColor("Mint Cream", Colors.MintCream))
        Me.Add(New KnownColor("Midnight Blue", Colors.MidnightBlue))
        Me.Add(New KnownColor("Medium Violet Red", Colors.MediumVioletRed))
        Me.Add(New KnownColor("Medium Turquoise", Colors.MediumTurquoise))
        Me.Add(New KnownColor("Medium Spring Green", Colors.MediumSpringGreen))
        Me.Add(New KnownColor("Medium Slate Blue", Colors.MediumSlateBlue))
        Me.Add(New KnownColor("Light Sky Blue", Colors.LightSkyBlue))
        Me.Add(New KnownColor("Light Slate Gray", Colors.LightSlateGray))
        Me.Add(New KnownColor("Light Steel Blue", Colors.LightSteelBlue))
        Me.Add(New KnownColor("Light Yellow", Colors.LightYellow))
        Me.Add(New KnownColor("Lime", Colors.Lime))
        Me.Add(New KnownColor("Lime Green", Colors.LimeGreen))
        Me.Add(New KnownColor("Pale Green", Colors.PaleGreen))
        Me.Add(New KnownColor("Linen", Colors.Linen))
        Me.Add(New KnownColor("Maroon", Colors.Maroon))
        Me.Add(New KnownColor("Medium Aquamarine", Colors.MediumAquamarine))
        Me.Add(New KnownColor("Medium Blue", Colors.MediumBlue))
        Me.Add(New KnownColor("Medium Orchid", Colors.MediumOrchid))
        Me.Add(New KnownColor("Medium Purple", Colors.MediumPurple))
        Me.Add(New KnownColor("Medium Sea Green", Colors.MediumSeaGreen))
        Me.Add(New KnownColor("Magenta", Colors.Magenta))
        Me.Add(New KnownColor("Pale Turquoise", Colors.PaleTurquoise))
        Me.Add(New KnownColor("Pale Violet Red", Colors.PaleVioletRed))
        Me.Add(New KnownColor("Papaya Whip", Colors.PapayaWhip))
        Me.Add(New KnownColor("Slate Gray", Colors.SlateGray))
        Me.Add(New KnownColor("Snow", Colors.Snow))
        Me.Add(New KnownColor("Spring Green", Colors.SpringGreen))
        Me.Add(New KnownColor("Steel Blue", Colors.SteelBlue))
        Me.Add(New KnownColor("Tan", Colors.Tan))
        Me.Add(New KnownColor("Teal", Colors.Teal))
        Me.Add(New KnownColor("Slate Blue", Colors.SlateBlue))
        Me.Add(New KnownColor("Thistle", Colors.Thistle))
        Me.Add(New KnownColor("Turquoise", Colors.Turquoise))
        Me.Add(New KnownColor("Violet", Colors.Violet))
        Me.Add(New KnownColor("Wheat", Colors.Wheat))
        Me.Add(New KnownColor("White", Colors.White))
        Me.Add(New KnownColor("White Smoke", Colors.WhiteSmoke))
        Me.Add(New KnownColor("Tomato", Colors.Tomato))
        Me.Add(New KnownColor("Light Sea Green", Colors.LightSeaGreen))
        Me.Add(New KnownColor("Sky Blue", Colors.SkyBlue))
        Me.Add(New KnownColor("Sienna", Colors.Sienna))
        Me.Add(New KnownColor("Peach Puff", Colors.PeachPuff))
        Me.Add(New KnownColor("Peru", Colors.Peru))
        Me.Add(New KnownColor("Pink", Colors.Pink))
        Me.Add(New KnownColor("Plum", Colors.Plum))
        Me.Add(New KnownColor("Powder Blue", Colors.PowderBlue))
        Me.Add(New KnownColor("Purple", Colors.Purple))
        Me.Add(New KnownColor("Silver", Colors.Silver))
        Me.Add(New KnownColor("Red", Colors.Red))
        Me.Add(New KnownColor("Royal Blue", Colors.RoyalBlue))
        Me.Add(New KnownColor("Saddle Brown", Colors.SaddleBrown))
        Me.Add(New KnownColor("Salmon", Colors.Salmon))
        Me.Add(New KnownColor("Sandy Brown", Colors.SandyBrown))
        Me.Add(New KnownColor("Sea Green", Colors.SeaGreen))
        Me.Add(New KnownColor("Sea Shell", Colors.SeaShell))
        Me.Add(New KnownColor("Rosy Brown", Colors.RosyBrown))
        Me.Add(New KnownColor("Yellow", Colors.Yellow))
        Me.Add(New KnownColor("Light Salmon", Colors.LightSalmon))
        Me.Add(New KnownColor("Light Green", Colors.LightGreen))
        Me.Add(New KnownColor("Dark Red", Colors.DarkRed))
        Me.Add(New KnownColor("Dark Orchid", Colors.DarkOrchid))
        Me.Add(New KnownColor("Dark Orange", Colors.DarkOrange))
        Me.Add(New KnownColor("Dark Olive Green", Colors.DarkOliveGreen))
        Me.Add(New KnownColor("Dark Magenta", Colors.DarkMagenta))
        Me.Add(New KnownColor("Dark Khaki", Colors.DarkKhaki))
        Me.Add(New KnownColor("Dark Green", Colors.DarkGreen))
        Me.Add(New KnownColor("Dark Gray", Colors.DarkGray))
        Me.Add(New KnownColor("Dark Goldenrod", Colors.DarkGoldenrod))
        Me.Add(New KnownColor("Dark Cyan", Colors.DarkCyan))
        Me.Add(New KnownColor("Dark Blue", Colors.DarkBlue))
        Me.Add(New KnownColor("Cyan", Colors.Cyan))
        Me.Add(New KnownColor("Crimson", Colors.Crimson))
        Me.Add(New KnownColor("Cornsilk", Colors.Cornsilk))
        Me.Add(New KnownColor("Cornflower Blue", Colors.CornflowerBlue))
        Me.Add(New KnownColor("Coral", Colors.Coral))
        Me.Add(New KnownColor("Chocolate", Colors.Chocolate))
        Me.Add(New KnownColor("Antique White", Colors.AntiqueWhite))
        Me.Add(New KnownColor("Aqua", Colors.Aqua))
        Me.Add(New KnownColor("Aquamarine", Colors.Aquamarine))
        Me.Add(New KnownColor("Azure", Colors.Azure))
        Me.Add(New KnownColor("Beige", Colors.Beige))
        Me.Add(New KnownColor("Bisque", Colors.Bisque))
        Me.Add(New KnownColor("Dark Salmon", Colors.DarkSalmon))
        Me.Add(New KnownColor("Black", Colors.Black))
        Me.Add(New KnownColor("Blue", Colors.Blue))
        Me.Add(New KnownColor("Blue Violet", Colors.BlueViolet))
        Me.Add(New KnownColor("Brown", Colors.Brown))
        Me.Add(New KnownColor("Burly Wood", Colors.BurlyWood))
        Me.Add(New KnownColor("Cadet Blue", Colors.CadetBlue))
        Me.Add(New KnownColor("Chartreuse", Colors.Chartreuse))
        Me.Add(New KnownColor("Blanched Almond", Colors.BlanchedAlmond))
        Me.Add(New KnownColor("Dark Sea Green", Colors.DarkSeaGreen))
        Me.Add(New KnownColor("Dark Slate Blue", Colors.DarkSlateBlue))
        Me.Add(New KnownColor("Dark Slate Gray", Colors.DarkSlateGray))
        Me.Add(New KnownColor("Hot Pink", Colors.HotPink))
        Me.Add(New KnownColor("Indian Red", Colors.IndianRed))
        Me.Add(New KnownColor("Indigo", Colors.Indigo))
        Me.Add(New KnownColor("Ivory", Colors.Ivory))
        Me.Add(New KnownColor("Khaki", Colors.Khaki))
        Me.Add(New KnownColor("Lavender", Colors.Lavender))
        Me.Add(New KnownColor("Honeydew", Colors.Honeydew))
        Me.Add(New KnownColor("Lavender Blush", Colors.LavenderBlush))
        Me.Add(New KnownColor("Lemon Chiffon", Colors.LemonChiffon))
        Me.Add(New KnownColor("Light Blue", Colors.LightBlue))
        Me.Add(New KnownColor("Light Coral", Colors.LightCoral))
        Me.Add(New KnownColor("Light Cyan", Colors.LightCyan))
        Me.Add(New KnownColor("Light Goldenrod Yellow", Colors.LightGoldenrodYellow))
        Me.Add(New KnownColor("Light Gray", Colors.LightGray))
        Me.Add(New KnownColor("Lawn Green", Colors.LawnGreen))
        Me.Add(New KnownColor("Light Pink", Colors.LightPink))
        Me.Add(New KnownColor("Green Yellow", Colors.GreenYellow))
        Me.Add(New KnownColor("Gray", Colors.Gray))
        Me.Add(New KnownColor("Dark Turquoise", Colors.DarkTurquoise))
        Me.Add(New KnownColor("Dark Violet", Colors.DarkViolet))
        Me.Add(New KnownColor("Deep Pink", Colors.DeepPink))
        Me.Add(New KnownColor("Deep Sky Blue", Colors.DeepSkyBlue))
        Me.Add(New KnownColor("Dim Gray", Colors.DimGray))
        Me.Add(New KnownColor("Dodger Blue", Colors.DodgerBlue))
        Me.Add(New KnownColor("Green", Colors.Green))
        Me.Add(New KnownColor("Firebrick", Colors.Firebrick))
        Me.Add(New KnownColor("Forest Green", Colors.ForestGreen))
        Me.Add(New KnownColor("Fuchsia", Colors.Fuchsia))
        Me.Add(New KnownColor("Gainsboro", Colors.Gainsboro))
        Me.Add(New KnownColor("Ghost White", Colors.GhostWhite))
        Me.Add(New KnownColor("Gold", Colors.Gold))
        Me.Add(New KnownColor("Goldenrod", Colors.Goldenrod))
        Me.Add(New KnownColor("Floral White", Colors.FloralWhite))
        Me.Add(New KnownColor("Yellow Green", Colors.YellowGreen))
        ' List.Sort is not stable, so entries with equal hue, such as Black, White and the grays,
        ' which report 0 like Red, have no guaranteed order among themselves.
        Me.Sort(Function(u, v)
                    Return u.Hue.CompareTo(v.Hue)
                End Function)
    End Sub
    ''' <summary>
    ''' Appends without re-sorting, so custom entries sit after the hue-ordered ones in the order
    ''' they were added. The name is the color's ToString, the #AARRGGBB hex form for an ordinary
    ''' color, and nothing stops the same color being added twice.
    ''' </summary>
    Public Sub AddCustomColor(c As Color)
        Me.Add(New KnownColor(c.ToString, c, True))
        ' An empty property name tells WPF bindings that everything on the object may have
        ' changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub
    Public Sub RemoveCustomColor(c As Color)
        ' Only entries flagged custom are searched, so a predefined entry with the same value is
        ' never matched here. With duplicates, the first custom one in list order is found.
        Dim match = Me.FirstOrDefault(Function(clr) clr.IsCustom AndAlso clr.Color = c)
        ' When no custom entry has that color, nothing happens and no event is raised.
        If match IsNot Nothing Then
            Me.Remove(match)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
        End If
    End Sub
    ''' <summary>
    ''' This is the list's only change signal; calling the inherited List methods directly raises
    ''' nothing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
''' <summary>
''' An entry cannot change after construction. Equality and hashing rest on Color alone, so entries
''' with different names or custom flags but the same color are equal.
''' </summary>
Public Class KnownColor
    ''' <summary>
    ''' Leaves every property at its default, with Name and NameLower as Nothing and Hue 0.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(pName As String, clr As Color, Optional pIsCustom As Boolean = False)
        _Name = pName
        ' "Light Goldenrod Yellow" becomes "lightgoldenrodyellow"; ToLower uses the current
        ' culture.
        _NameLower = pName.ToLower.Replace(" ", "")
        _Color = clr
        _IsCustom = pIsCustom
        ' Hue is System.Drawing's GetHue of the converted color, in degrees from 0 up to but not
        ' including 360, and is the key the list sorts on.
        _Hue = HelperFunctions.WPFColorToSysDrawingColor(clr).GetHue
    End Sub
    Public ReadOnly Property Name As String
    Public ReadOnly Property Color As Color
    Public ReadOnly Property IsCustom As Boolean
    Public ReadOnly Property Hue As Double
    Public ReadOnly Property NameLower As String
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing and WPF's binding sentinels give False rather than an exception, since bindings
        ' can pass them while a source is unset or detached.
        If obj Is Nothing OrElse obj Is DependencyProperty.UnsetValue OrElse obj Is BindingOperations.DisconnectedSource Then
            Return False
        ElseIf TypeOf (obj) Is KnownColor Then
            Return Color.Equals(CType(obj, KnownColor).Color)
        ElseIf TypeOf (obj) Is Color Then
            Return Color.Equals(CType(obj, Color))
        End If
        ' Any other type throws, so comparing with, say, a string raises an ArgumentException
        ' instead of returning False.
        Throw New ArgumentException("obj must be of type KnownColor or Color.")
    End Function
    ''' <summary>
    ''' Consistent with Equals: equal colors give equal hashes, and the hash matches that of a bare
    ''' Color an entry may be compared with.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Color.GetHashCode
    End Function
    ''' <summary>
    ''' Shows the display name rather than the color value; for a custom entry that name is the hex
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
''' <summary>
''' Maps True to "Recent Colors" and False to "Predefined Colors".
''' </summary>
Public Class BooleanToColorTypeConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        ' CBool treats Nothing as False, giving "Predefined Colors". A value that cannot convert
        ' to Boolean, such as a non-numeric string, throws.
        Return If(Not CBool(value), "Predefined Colors", "Recent Colors")
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' Only one-way binding is supported.
        Throw New NotSupportedException
    End Function
End Class

''' <summary>
''' Adds nothing to List(Of KnownColor); it only gives that list type a non-generic name.
''' </summary>
Public Class KnownColorsList : Inherits List(Of KnownColor)
End Class

''' <summary>
''' A changeable point that raises change notifications, unlike the System.Windows.Point
''' structure. It converts to and from that structure. Its data contract sits in the drawing
''' model's namespace, where saved drawings (and DrawingSerializer's recovery of old files) put
''' a Location's X and Y.
''' </summary>
<System.Runtime.Serialization.DataContract(Namespace:="http://schemas.datacontract.org/2004/07/BridaTor.VM")>
Public Class PointClass : Implements INotifyPropertyChanged, System.IEquatable(Of PointClass), System.IEquatable(Of System.Windows.Point)
    ''' <summary>
    ''' Every change notification goes through here with the property's name, so listeners can tell
    ''' X from Y.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    ''' <summary>
    ''' Returns a fresh instance on each read, so a caller that changes the returned point does not
    ''' alter what later reads return.
    ''' </summary>
    Public Shared ReadOnly Property Empty As PointClass
        Get
            Return New PointClass With {._X = 0.0, ._Y = 0.0}
        End Get
    End Property
    Private _X As Double = 0.0
    <System.Runtime.Serialization.DataMember>
    Public Property X As Double
        Get
            Return _X
        End Get
        Set
            ' Raising only on a real change avoids notification loops. NaN never equals itself, so
            ' assigning NaN raises the event every time.
            If _X <> Value Then
                _X = Value
                RaisePropertyChanged("X")
            End If
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _Y As Double = 0.0
    <System.Runtime.Serialization.DataMember>
    Public Property Y As Double
        Get
            Return _Y
        End Get
        Set
            If _Y <> Value Then
                _Y = Value
                RaisePropertyChanged("Y")
            End If
        End Set
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Goes through the setters, but no handler can be attached yet, so nothing hears these
    ''' changes.
    ''' </summary>
    Public Sub New(px As Double, py As Double)
        X = px
        Y = py
    End Sub
    ''' <summary>
    ''' Copies the values; the returned structure does not follow later changes to this instance.
    ''' </summary>
    Public Function ToPoint() As System.Windows.Point
        Return New System.Windows.Point(_X, _Y)
    End Function
    Public Shared Function FromPoint(p As System.Windows.Point) As PointClass
        Return New PointClass(p.X, p.Y)
    End Function
    ''' <summary>
    ''' A new instance with the same values and no listeners.
    ''' </summary>
    Public Function Clone() As PointClass
        Return New PointClass(_X, _Y)
    End Function
    ''' <summary>
    ''' Returns a new point and leaves both operands and their listeners untouched; (1, 2) + (3, 4)
    ''' gives (4, 6).
    ''' </summary>
    Public Shared Operator +(a As PointClass, b As PointClass) As PointClass
        Return New PointClass(a._X + b._X, a._Y + b._Y)
    End Operator
    Public Overrides Function ToString() As String
        ' Formatted with the current culture, so X 1.5 and Y 2 read "1.5, 2" in English but "1,5,
        ' 2" where the comma is the decimal separator.
        Return $"{_X}, {_Y}"
    End Function
    Public Overloads Function Equals(other As PointClass) As Boolean _
            Implements System.IEquatable(Of PointClass).Equals
        ' Exact floating-point comparison with no tolerance, so a coordinate computed as 0.1 + 0.2
        ' does not equal 0.3.
        Return _X = other._X AndAlso _Y = other._Y
    End Function
    Public Overloads Function Equals(other As System.Windows.Point) As Boolean _
            Implements System.IEquatable(Of System.Windows.Point).Equals
        ' Lets a PointClass be compared directly with a Point by the same exact rule.
        Return _X = other.X AndAlso _Y = other.Y
    End Function
End Class
