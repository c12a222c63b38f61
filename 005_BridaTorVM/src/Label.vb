' Label is a rectangular drawing object that holds display text plus the font, brush, wrapping and
' alignment settings used to draw it, and it can size its font to fit its box. When AutoFontSize
' is on, the setters of Text, DesignerText, Size, AutoFontSize and TextWrapping call
' ComputeAutoFontSize, which binary-searches for a fitting font size and writes it to FontSize.
' DesignerText feeds Text while SameAsDesignerText is true. Font family, style, weight and stretch
' are serialized through string twins. The Bake overloads build a copy whose text and font come
' from the designer text or from bindings resolved against data.
Imports System.Windows
Imports System.ComponentModel
Imports GalaSoft.MvvmLight.Command


Public Class Label
Inherits BridaTor.VM.RectangularObject

    'we want obserable properties
#Region " Properties "

    ''' <summary>
    ''' Defaults to a transparent brush and plays no part in font fitting.
    ''' </summary>
    Private _Fill As Media.Brush = Media.Brushes.Transparent
    <Browsable(False)>
    Public Property Fill As Media.Brush
        Get
            Return _Fill
        End Get
        Set(ByVal value As Media.Brush)
            [Set](_Fill, value)
        End Set
    End Property


    Private _Text As String = ""
    'Label text. Used to render text object.
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            ' The fit runs before the value is stored and measures the incoming string, so
            ' FontSize is already updated when Text's change notification goes out; null or empty
            ' text leaves FontSize as it was.
            If AutoFontSize Then
                If Not String.IsNullOrEmpty(value) Then
                    ComputeAutoFontSize(value)
                End If
            End If
            [Set](_Text, value)

        End Set
    End Property

    Private _DesignerText As String = ""
    'Displayed in designer.
    Public Property DesignerText() As String
        Get
            Return _DesignerText
        End Get
        Set(ByVal value As String)
            ' Same fit rule as Text: the new designer string is measured before it is stored, and
            ' empty or null text keeps the current FontSize.
            If AutoFontSize Then
                If Not String.IsNullOrEmpty(value) Then
                    ComputeAutoFontSize(value)
                End If
            End If
            [Set](_DesignerText, value)
            If _SameAsDesignerText Then
                ' Going through the Text setter instead of the field raises Text's notification,
                ' and with AutoFontSize on it measures the same string a second time.
                Text = _DesignerText
            End If
        End Set
    End Property

    ''' <summary>
    ''' Binary search on font size between 1 and the box height. Each pass measures the text at the
    ''' midpoint size and keeps the upper half if the text fits, or the lower half if it doesn't,
    ''' and it stops once the bounds are within 0.1. For a 200 by 60 box the first probe is 30.5 and
    ''' about ten passes follow. If no probed size fits, the lower bound stays at 1 and FontSize
    ''' becomes 1; a box at most 1 high skips the loop and also gives 1.
    ''' </summary>
    Public Sub ComputeAutoFontSize(ByVal value As String)
        Dim REDUCED_RECT_WIDTH As Double = Size.Width - 6 'margin
        Dim REDUCED_RECT_HEIGHT As Double = Size.Height
        Dim lb As Double = 1
        Dim ub As Double = REDUCED_RECT_HEIGHT
        While ub - lb > 0.1
            Dim midSize As Double = (lb + ub) / 2
            Dim formattedText As Media.FormattedText

            ' Measured with the label's own face, style, weight and stretch and the display's
            ' pixels-per-dip; trimming is switched off so overflowing text is measured in full
            ' rather than cut short.
            formattedText = New Media.FormattedText(value, Globalization.CultureInfo.CurrentCulture, System.Windows.FlowDirection.LeftToRight, New Media.Typeface(FontFamily, FontStyle, FontWeight, FontStretch), midSize, Stroke, ViewModelLocator.ScreenService.GetPixelsPerDip()) With {.Trimming = TextTrimming.None}

            ' With either wrapping mode the lines break at the reduced width, so the fitted size
            ' is mostly limited by the wrapped block's height; with NoWrap the text stays on one
            ' line and its width must fit as well.
            If TextWrapping = TextWrapping.Wrap OrElse TextWrapping = TextWrapping.WrapWithOverflow Then
                formattedText.MaxTextWidth = REDUCED_RECT_WIDTH
            End If
            If formattedText.Width <= REDUCED_RECT_WIDTH AndAlso formattedText.Height <= REDUCED_RECT_HEIGHT Then
                lb = midSize
            Else
                ub = midSize
            End If
        End While
        ' Rounded to two decimals, e.g. a final lower bound of 23.4567 becomes 23.46; assigning
        ' FontSize raises its notification.
        FontSize = Math.Round(lb, 2)
    End Sub

    Public Overrides Property Size As SizeClass
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As SizeClass)
            ' Stored through the base first so the fit measures against the new box; the text
            ' measured is DesignerText while SameAsDesignerText is true, and Text otherwise.
            MyBase.Size = value
            If AutoFontSize Then
                If Not String.IsNullOrEmpty(If(SameAsDesignerText, DesignerText, Text)) Then
                    ComputeAutoFontSize(If(SameAsDesignerText, DesignerText, Text))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts true, so a new label shows its designer text.
    ''' </summary>
    Private _SameAsDesignerText As Boolean = True
    'Whether label text should be same as designer text.
    Public Property SameAsDesignerText() As Boolean
        Get
            Return _SameAsDesignerText
        End Get
        Set(ByVal value As Boolean)
            [Set](_SameAsDesignerText, value)
            ' Switching on copies the designer text into Text through its setter; switching off
            ' keeps whatever Text holds.
            If value Then
                Text = _DesignerText
            End If
        End Set
    End Property

    ''' <summary>
    ''' Transient editing state, excluded from XML and data-contract serialization.
    ''' </summary>
    Private _IsEditing As Boolean = False
    <Xml.Serialization.XmlIgnore>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property IsEditing() As Boolean
        Get
            Return _IsEditing
        End Get
        Set(ByVal value As Boolean)
            If _IsEditing <> value Then
                ' Uses the overload that takes an explicit property name; the inequality check
                ' means only real changes notify.
                [Set]("IsEditing", _IsEditing, value)
            End If
        End Set
    End Property


    Private _ShowBorder As Boolean = True
    Public Property ShowBorder As Boolean
        Get
            Return _ShowBorder
        End Get
        Set(ByVal value As Boolean)
            [Set](_ShowBorder, value)
        End Set
    End Property


    ''' <summary>
    ''' Calibri by default. The FontFamily object itself is not serialized, because
    ''' FontFamilyAsString carries it. Setting the family, style, weight or stretch does not refit
    ''' the text.
    ''' </summary>
    Private _FontFamily As Media.FontFamily = New Media.FontFamily("Calibri")
    <Xml.Serialization.XmlIgnore>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property FontFamily As Media.FontFamily
        Get
            Return _FontFamily
        End Get
        Set(ByVal value As Media.FontFamily)
            [Set](_FontFamily, value)
        End Set
    End Property


    Public Property FontFamilyAsString As String
        Get
            Return _FontFamily.ToString
        End Get
        Set(ByVal value As String)
            ' Only a different name is parsed. The converter's result replaces the field directly,
            ' and the notifications use "FontFamily" so bindings to the object property refresh.
            If _FontFamily.ToString <> value Then
                RaisePropertyChanging("FontFamily")
                _FontFamily = New Media.FontFamilyConverter().ConvertFromString(value)
                RaisePropertyChanged("FontFamily")
            End If
        End Set
    End Property


    Private _FontSize As Double = 12
    Public Property FontSize As Double
        Get
            Return _FontSize

        End Get
        Set(ByVal value As Double)
            ' The explicit notification below goes out whatever [Set] decided, so every assignment
            ' is announced, including a refit that lands on the same size.
            [Set](_FontSize, value)
            RaisePropertyChanged("FontSize")
        End Set
    End Property

    Private _AutoFontSize As Boolean = False
    Public Property AutoFontSize As Boolean
        Get
            Return _AutoFontSize

        End Get
        Set(ByVal value As Boolean)
            ' Turning it on refits at once using the shown text; turning it off leaves the last
            ' fitted FontSize in place.
            [Set](_AutoFontSize, value)
            If value Then
                If Not String.IsNullOrEmpty(If(SameAsDesignerText, DesignerText, Text)) Then
                    ComputeAutoFontSize(If(SameAsDesignerText, DesignerText, Text))
                End If
            End If
        End Set
    End Property

    Private _FontStyle As System.Windows.FontStyle = FontStyles.Normal
    <Xml.Serialization.XmlIgnore>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property FontStyle As System.Windows.FontStyle
        Get
            Return _FontStyle
        End Get
        Set(ByVal value As System.Windows.FontStyle)
            [Set](_FontStyle, value)
        End Set
    End Property


    ''' <summary>
    ''' No equality test guards this setter, so every assignment raises both notifications under the
    ''' name "FontStyle".
    ''' </summary>
    Public Property FontStyleAsString As String
        Get
            Return _FontStyle.ToString
        End Get
        Set(ByVal value As String)
            RaisePropertyChanging("FontStyle")
            ' Only "Oblique" and "Italic" are recognized, case-sensitively; any other string,
            ' "Normal" included, gives Normal.
            Select Case value
                Case "Oblique"
                    _FontStyle = FontStyles.Oblique
                Case "Italic"
                    _FontStyle = FontStyles.Italic
                Case Else
                    _FontStyle = FontStyles.Normal
            End Select
            RaisePropertyChanged("FontStyle")
        End Set
    End Property


    Private _TextWrapping As TextWrapping = TextWrapping.Wrap
    Public Property TextWrapping As TextWrapping
        Get
            Return _TextWrapping
        End Get
        Set(ByVal value As TextWrapping)
            ' Wrapping changes how the text is measured, so a new mode triggers a refit.
            [Set](_TextWrapping, value)
            If AutoFontSize Then
                If Not String.IsNullOrEmpty(If(SameAsDesignerText, DesignerText, Text)) Then
                    ComputeAutoFontSize(If(SameAsDesignerText, DesignerText, Text))
                End If
            End If
        End Set
    End Property

    Private _FontStretch As FontStretch = FontStretches.Normal
    <Xml.Serialization.XmlIgnore>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property FontStretch As FontStretch
        Get
            Return _FontStretch
        End Get
        Set(ByVal value As FontStretch)
            [Set](_FontStretch, value)
        End Set
    End Property


    Public Property FontStretchAsString As String
        Get
            Return _FontStretch.ToString()
        End Get
        Set(ByVal value As String)
            ' Notifications use "FontStretch", as in the other string twins, while the converter
            ' parses the stored name back into the field.
            RaisePropertyChanging("FontStretch")
            _FontStretch = New FontStretchConverter().ConvertFromString(value)
            RaisePropertyChanged("FontStretch")
        End Set
    End Property


    ''' <summary>
    ''' Starts as NaN; ComputeAutoFontSize does not use it.
    ''' </summary>
    Private _LineHeight As Double = Double.NaN
    Public Property LineHeight As Double
        Get
            Return _LineHeight
        End Get
        Set(ByVal value As Double)
            [Set](_LineHeight, value)
        End Set
    End Property

    Private _FontWeight As FontWeight = FontWeights.Normal
    <Xml.Serialization.XmlIgnore>
    <Runtime.Serialization.IgnoreDataMember>
    Public Property FontWeight As FontWeight
        Get
            Return _FontWeight
        End Get
        Set(ByVal value As FontWeight)
            [Set](_FontWeight, value)
        End Set
    End Property


    Public Property FontWeightAsString As String
        Get
            Return _FontWeight.ToString()
        End Get
        Set(ByVal value As String)
            ' Same pattern as the stretch twin: the converter parses the name, bracketed by
            ' notifications for "FontWeight".
            RaisePropertyChanging("FontWeight")
            _FontWeight = New FontWeightConverter().ConvertFromString(value)
            RaisePropertyChanged("FontWeight")
        End Set
    End Property


    Private _TextDecoration As TextDecorationType = TextDecorationType.None
    Public Property TextDecoration As TextDecorationType
        Get
            Return _TextDecoration
        End Get
        Set(ByVal value As TextDecorationType)
            [Set](_TextDecoration, value)
        End Set
    End Property


    ''' <summary>
    ''' Besides drawing the text, this brush is passed to FormattedText when measuring, where it
    ''' does not change the measured size.
    ''' </summary>
    Private _Stroke As Media.Brush = Media.Brushes.Black
    Public Property Stroke As Media.Brush
        Get
            Return _Stroke
        End Get
        Set(ByVal value As Media.Brush)
            [Set](_Stroke, value)
        End Set
    End Property


    Private _HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
    Public Property HorizontalAlignment As HorizontalAlignment
        Get
            Return _HorizontalAlignment
        End Get
        Set(ByVal value As HorizontalAlignment)
            [Set](_HorizontalAlignment, value)
        End Set
    End Property

    Private _TextAlignment As TextAlignment = TextAlignment.Center
    Public Property TextAlignment As TextAlignment
        Get
            Return _TextAlignment
        End Get
        Set(ByVal value As TextAlignment)
            [Set](_TextAlignment, value)
        End Set
    End Property

    Private _VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
    Public Property VerticalAlignment As VerticalAlignment
        Get
            Return _VerticalAlignment
        End Get
        Set(ByVal value As VerticalAlignment)
            [Set](_VerticalAlignment, value)
        End Set
    End Property


#End Region

    Public Sub New()
        MyBase.New()
        ' Height and width are set on the existing SizeClass object rather than by assigning Size,
        ' so the Size setter and its refit don't run.
        Size.Height = 60
        Size.Width = 200
    End Sub
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Label"
        End Get
    End Property
    ''' <summary>
    ''' Category is fixed, and any assignment throws whatever the value.
    ''' </summary>
    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

    Public Overrides Function Clone() As Object
        ' DirectCast throws InvalidCastException if the base clone is not a Label.
        Return DirectCast(MyBase.Clone(), Label)
    End Function


    Public Overrides Function Bake() As DrawingObject
        Dim d As Label = DirectCast(MyBase.Bake(), Label)
        ' Written to the field, so the copy's text is the designer text regardless of
        ' SameAsDesignerText, with no notification and no refit.
        d._Text = d._DesignerText
        Return d
    End Function

    ''' <summary>
    ''' Resolves Text, FontFamilyAsString and FontSize against the row, passing each current value
    ''' with its property name. Text is assigned first through its setter, so an auto-fit uses the
    ''' copy's font as it was then. Only a FontSize expression binding that parses overrides that
    ''' fitted size; without one the copy keeps it.
    ''' </summary>
    Public Overrides Function Bake(ByVal drv As System.Data.DataRowView) As DrawingObject
        Dim d As DrawingObject = MyBase.Bake(drv)
        With DirectCast(d, Label)
            .Text = BakeInternal("Text", Text, drv.ToDictionary)
            .FontFamilyAsString = BakeInternal("FontFamilyAsString", FontFamilyAsString, drv.ToDictionary)
            Dim val As Double
            ' Parsed with the current culture. Without a binding, or if parsing fails, the copy keeps
            ' the FontSize it got from the base bake or the auto-fit.
            If ExpressionBindings.ContainsKey("FontSize") AndAlso Double.TryParse(BakeInternal("FontSize", FontSize.ToString, drv.ToDictionary), val) Then .FontSize = val
        End With
        Return d
    End Function

    ''' <summary>
    ''' Same order and rules as the DataRowView overload, with the values dictionary passed straight
    ''' through.
    ''' </summary>
    Public Overrides Function Bake(ByVal values As System.Collections.Generic.Dictionary(Of String, String)) As DrawingObject
        Dim d As DrawingObject = MyBase.Bake(values)
        With DirectCast(d, Label)
            .Text = BakeInternal("Text", Text, values)
            .FontFamilyAsString = BakeInternal("FontFamilyAsString", FontFamilyAsString, values)
            Dim val As Double
            ' Only with a FontSize binding does the resolved string replace the size; a result
            ' that does not parse, such as "12pt", leaves the copy's size unchanged.
            If ExpressionBindings.ContainsKey("FontSize") AndAlso Double.TryParse(BakeInternal("FontSize", FontSize.ToString, values), val) Then .FontSize = val
        End With
        Return d
    End Function
    ''' <summary>
    ''' Collects the variable names this label depends on: the base object's, those written inside
    ''' Text itself, and those in the expression bindings keyed "Text", "FontFamily" and "FontSize".
    ''' A missing binding adds nothing. Concat keeps duplicates, so a name used in both Text and a
    ''' binding appears twice.
    ''' </summary>
    Public Overrides Function GetVariables() As String()
        Dim baseVars As String() = MyBase.GetVariables()
        Dim textVariables As String() = ExpressionEvaluator.GetVariables(Text)
        Dim textBindingVariables As String() = New String() {}
        If ExpressionBindings.ContainsKey("Text") Then
            textBindingVariables = ExpressionEvaluator.GetVariables(ExpressionBindings.Item("Text"))
        End If
        Dim fontFamilyBindingVariables As String() = New String() {}
        If ExpressionBindings.ContainsKey("FontFamily") Then
            fontFamilyBindingVariables = ExpressionEvaluator.GetVariables(ExpressionBindings.Item("FontFamily"))
        End If
        Dim fontSizeBindingVariables As String() = New String() {}
        If ExpressionBindings.ContainsKey("FontSize") Then
            fontSizeBindingVariables = ExpressionEvaluator.GetVariables(ExpressionBindings.Item("FontSize"))
        End If
        Return baseVars.Concat(textVariables).Concat(textBindingVariables).Concat(fontFamilyBindingVariables).Concat(fontSizeBindingVariables).ToArray
    End Function

End Class
