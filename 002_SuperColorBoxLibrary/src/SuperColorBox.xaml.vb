' A colour picker control: the user picks a hue on a ring-shaped wheel, darkens it with a value
' slider, sets opacity with a transparency slider, or picks a colour from a filtered known-colour
' list, by typed name, comma-separated numbers or hex, or with an eye dropper. Three dependency
' properties form a chain: SelectedWheelColor holds the hue at full value, SelectedColor is that
' hue after the value slider, and SelectedColorWithAlpha adds the slider's alpha and is the public
' result. Its change callback rebuilds ParametricColor, raises ColorChanged and syncs the search
' box and list. Internal writes raise _SelectedColorWithAlphaSetInternally so the callback does
' not derive the wheel and sliders again.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SuperColorBox

    ''' <summary>
    ''' Raised from the SelectedColorWithAlpha change callback, so it fires on every actual change,
    ''' whether the change came from inside the control or outside.
    ''' </summary>
    Public Event ColorChanged As Action
    Public Sub RaiseColorChangedEvent()
        RaiseEvent ColorChanged()
    End Sub


    ''' <summary>
    ''' True while the control writes SelectedColorWithAlpha from values it has already pushed to
    ''' the wheel and sliders. Callers set it just before the write and clear it just after.
    ''' </summary>
    Private _SelectedColorWithAlphaSetInternally As Boolean = False

    ''' <summary>
    ''' Searched both by the typed text and by equality with each new colour, and exposed read-only
    ''' through KnownColors.
    ''' </summary>
    Private _KnownColors As New KnownColors

    Public Sub New()

        InitializeComponent()
        ' The yellow is assigned inside the initializer, before any handler is attached, so it
        ' does not reach SelectedColorWithAlpha; that keeps its Red default until the instance's
        ' Color is edited.
        Dim startColor As New ParametricColor With {.Color = Colors.Yellow}
        Me.ParametricColor = startColor

        ' Runs in addition to the handler ParametricColorChanged attached during the assignment
        ' above. This one copies only into SelectedColorWithAlpha, with the flag raised.
        AddHandler startColor.PropertyChanged, Sub(sender, e)
                                                   If e.PropertyName = "Color" Then
                                                       _SelectedColorWithAlphaSetInternally = True
                                                       SelectedColorWithAlpha = startColor.Color
                                                       _SelectedColorWithAlphaSetInternally = False
                                                   End If
                                               End Sub

        AddHandler KnownColorsListBox.SelectionChanged, AddressOf KnownColorsListBox_SelectionChanged

        ' SetCurrentValue changes the value without replacing any binding set on the property.
        SetCurrentValue(SelectedWheelColorProperty, Colors.Red)

        MyColorWheel.SetCurrentValue(SelectedWheelColorProperty, Colors.Red)
        ' Both sliders start at 1, meaning full value and full opacity.
        ValueSlider.SetCurrentValue(ArcSlider.ValueProperty, 1.0)
        TransparencySlider.SetCurrentValue(ArcSlider.ValueProperty, 1.0)
    End Sub

    Public Shared ReadOnly SelectedWheelColorProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedWheelColor", GetType(Color), GetType(SuperColorBox), New PropertyMetadata(Colors.Red))


    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedColor", GetType(Color), GetType(SuperColorBox), New PropertyMetadata(Colors.Red))

    ''' <summary>
    ''' The coerce callback forces alpha to 255 while IsWithAlpha is False; the change callback runs
    ''' after coercion.
    ''' </summary>
    Public Shared ReadOnly SelectedColorWithAlphaProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedColorWithAlpha", GetType(Color), GetType(SuperColorBox), New PropertyMetadata(Colors.Red, AddressOf SelectedColorWithAlphaChanged, AddressOf CoerceSelectedColorWithAlpha))

    Public Property SelectedWheelColor As Color
        Get
            Return CType(GetValue(SelectedWheelColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedWheelColorProperty, value)
        End Set
    End Property

    Public Property SelectedColor As Color
        Get
            Return CType(GetValue(SelectedColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Public Property SelectedColorWithAlpha As Color
        Get
            Return CType(GetValue(SelectedColorWithAlphaProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedColorWithAlphaProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' When the colour comes from outside, the wheel, value slider and transparency slider are
    ''' derived from it. For example, alpha 128 puts the transparency slider at 128/255 ≈ 0.502. The
    ''' rest runs for every change.
    ''' </summary>
    Private Shared Sub SelectedColorWithAlphaChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim SuperColorBox = CType(d, SuperColorBox)
        If Not SuperColorBox._SelectedColorWithAlphaSetInternally Then
            SuperColorBox.SelectedWheelColor = GetValueVariant(CType(e.NewValue, Color), 1)
            SuperColorBox.SelectedColor = CType(e.NewValue, Color)
            SuperColorBox.ValueSlider.Value = HelperFunctions.GetValue(WPFColorToSysDrawingColor(CType(e.NewValue, Color)))
            SuperColorBox.TransparencySlider.Value = CType(e.NewValue, Color).A / 255.0
        End If
        ' A fresh ParametricColor instance is stored, so ParametricColorChanged attaches a handler
        ' to it. Handlers on earlier instances stay attached.
        SuperColorBox.SetCurrentValue(ParametricColorProperty, New ParametricColor With {.Color = CType(e.NewValue, Color)})
        SuperColorBox.RaiseColorChangedEvent()

        Dim newColor As Color = CType(e.NewValue, Color)
        ' Looks for a known colour equal to the new colour, with alpha included.
        Dim knCol = SuperColorBox._KnownColors.FirstOrDefault(Function(c) c.Color = newColor)

        If knCol Is Nothing Then
            ' Formats the colour as #AARRGGBB with two uppercase hex digits per channel. For
            ' example, A=255, R=0, G=128, B=255 gives "#FF0080FF".
            SuperColorBox.ColorSearchTextBox.Text = $"#{newColor.A.ToString("X2")}{newColor.R.ToString("X2")}{newColor.G.ToString("X2")}{newColor.B.ToString("X2")}"
            SuperColorBox.KnownColorsListBox.SelectedItem = Nothing
        Else
            SuperColorBox.ColorSearchTextBox.Text = knCol.Name
            ' Setting SelectedItem raises SelectionChanged, which writes the same colour back. A
            ' dependency property does not call its change callback when the value is unchanged,
            ' so this does not recurse.
            SuperColorBox.KnownColorsListBox.SelectedItem = knCol
            SuperColorBox.KnownColorsListBox.ScrollIntoView(SuperColorBox.KnownColorsListBox.SelectedItem)
        End If
        SuperColorBox.ColorSearchTextBox.SelectAll()
    End Sub


    ''' <summary>
    ''' When False the transparency slider hides and SelectedColorWithAlpha is coerced to alpha 255.
    ''' </summary>
    Public Shared ReadOnly IsWithAlphaProperty As DependencyProperty = DependencyProperty.Register(
        "IsWithAlpha", GetType(Boolean), GetType(SuperColorBox), New PropertyMetadata(True, AddressOf IsWithAlphaChanged))

    Public Property IsWithAlpha As Boolean
        Get
            Return CBool(GetValue(IsWithAlphaProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsWithAlphaProperty, value)
        End Set
    End Property

    Private Shared Sub IsWithAlphaChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim SuperColorBox = CType(d, SuperColorBox)
        ' Hiding the slider alone would keep its old alpha. Resetting it to 1 and re-coercing
        ' turns the current colour opaque right away.
        SuperColorBox.TransparencySlider.Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
        If Not CBool(e.NewValue) Then SuperColorBox.TransparencySlider.Value = 1.0
        SuperColorBox.CoerceValue(SelectedColorWithAlphaProperty)
    End Sub

    Private Shared Function CoerceSelectedColorWithAlpha(d As DependencyObject, baseValue As Object) As Object
        Dim clr = CType(baseValue, Color)
        If CType(d, SuperColorBox).IsWithAlpha Then Return clr
        ' For example, #80FF0000 becomes #FFFF0000 while IsWithAlpha is False.
        Return Color.FromArgb(255, clr.R, clr.G, clr.B)
    End Function

    Public Shared ReadOnly ParametricColorProperty As DependencyProperty = DependencyProperty.Register(
        "ParametricColor", GetType(ParametricColor), GetType(SuperColorBox), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf ParametricColorChanged))


    Public Property ParametricColor As ParametricColor
        Get
            Return CType(GetValue(ParametricColorProperty), ParametricColor)
        End Get
        Set(value As ParametricColor)
            SetValue(ParametricColorProperty, value)
        End Set
    End Property

    Private Shared Sub ParametricColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim SuperColorBox = CType(d, SuperColorBox)
        Dim newParametricColor = CType(e.NewValue, ParametricColor)
        ' A binding may set Nothing, which has no edits to follow.
        If newParametricColor Is Nothing Then Return
        ' Edits to this instance's Color are copied into all three colour properties and both
        ' sliders, the wheel taking the hue at full value. The flag is held so the callback does
        ' not derive them a second time.
        AddHandler newParametricColor.PropertyChanged, Sub(sender, e2)

                                                           If e2.PropertyName = "Color" Then
                                                               SuperColorBox._SelectedColorWithAlphaSetInternally = True
                                                               SuperColorBox.SelectedWheelColor = GetValueVariant(newParametricColor.Color, 1)
                                                               SuperColorBox.SelectedColor = newParametricColor.Color
                                                               SuperColorBox.SelectedColorWithAlpha = newParametricColor.Color
                                                               SuperColorBox.TransparencySlider.Value = newParametricColor.A / 255.0
                                                               ' V comes from the ParametricColor instance itself,
                                                               ' not from a recomputation here.
                                                               SuperColorBox.ValueSlider.Value = newParametricColor.V
                                                               SuperColorBox._SelectedColorWithAlphaSetInternally = False
                                                           End If
                                                       End Sub

    End Sub
    Public ReadOnly Property KnownColors As KnownColors
        Get
            Return _KnownColors
        End Get
    End Property
    Private Sub Thumb_DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)

        ' Reads the current pointer position rather than the drag delta, so the colour follows the
        ' pointer wherever the thumb moves.
        SetSelectedColorFromPosition(Mouse.GetPosition(ThumbCanvas))

    End Sub
    Private Sub KnownColor_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim ContentPresenter = CType(sender, ContentPresenter)
        Dim KnownColor = CType(ContentPresenter.DataContext, KnownColor)
        ' The wheel holds the hue at full value, so the value slider darkens it only once.
        SelectedWheelColor = GetValueVariant(KnownColor.Color, 1)
        ValueSlider.Value = HelperFunctions.GetValue(WPFColorToSysDrawingColor(KnownColor.Color))
        ' The transparency slider is left as is, so the chosen known colour keeps the current
        ' opacity rather than its own alpha.
        SelectedColor = KnownColor.Color
        _SelectedColorWithAlphaSetInternally = True
        SelectedColorWithAlpha = GetTransparencyVariant(SelectedColor, TransparencySlider.Value)
        _SelectedColorWithAlphaSetInternally = False

    End Sub

    Private Sub MyColorWheel_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        SetSelectedColorFromPosition(e.GetPosition(ThumbCanvas))

    End Sub

    ''' <summary>
    ''' Acts only when the point lies strictly inside the ring. For example, with inner radius 50
    ''' and outer radius 100, a distance of 75 is accepted, while 100 or 30 is ignored. The chain is
    ''' recomputed in order: hue, then value, then alpha.
    ''' </summary>
    Private Sub SetSelectedColorFromPosition(ByVal pos As Point)
        Dim dist = Distance(MyColorWheel._Center, pos)
        If dist > MyColorWheel._InnerRadius AndAlso dist < MyColorWheel._OuterRadius Then

            SelectedWheelColor = MyColorWheel.PointToColor(pos, 1.0)
            SelectedColor = GetValueVariant(SelectedWheelColor, ValueSlider.Value)
            _SelectedColorWithAlphaSetInternally = True
            SelectedColorWithAlpha = GetTransparencyVariant(SelectedColor, TransparencySlider.Value)
            _SelectedColorWithAlphaSetInternally = False
        End If
    End Sub

    ''' <summary>
    ''' The parameter is not used; the slider's current value is read instead, and the wheel hue is
    ''' reapplied at that value.
    ''' </summary>
    Private Sub ValueSlider_ValueChanged(ByVal v As Double)
        SelectedColor = GetValueVariant(SelectedWheelColor, ValueSlider.Value)
        _SelectedColorWithAlphaSetInternally = True
        SelectedColorWithAlpha = GetTransparencyVariant(SelectedColor, TransparencySlider.Value)
        _SelectedColorWithAlphaSetInternally = False

    End Sub

    ''' <summary>
    ''' Only alpha changes; SelectedColor keeps its hue and value.
    ''' </summary>
    Private Sub TransparencySlider_ValueChanged(ByVal v As Double)
        _SelectedColorWithAlphaSetInternally = True
        SelectedColorWithAlpha = GetTransparencyVariant(SelectedColor, TransparencySlider.Value)
        _SelectedColorWithAlphaSetInternally = False
    End Sub

    Private Sub EyeDropperControl_ColorChanged(ByVal clr As System.Drawing.Color)
        Dim isBubbled As Boolean = False
        ' The filter sets isBubbled when the hit test reaches this control itself, and stops the
        ' test there. The result callback stops at the first hit.
        VisualTreeHelper.HitTest(Me,
                                 Function(d As DependencyObject)
                                     If d Is Me Then
                                         isBubbled = True
                                         Return HitTestFilterBehavior.Stop
                                     Else
                                         Return HitTestFilterBehavior.Continue
                                     End If
                                 End Function,
                                 Function(ht As HitTestResult) HitTestResultBehavior.Stop,
                                 New PointHitTestParameters(Mouse.GetPosition(Me)))
        If Not isBubbled Then
            ' The flag is not raised here, so the change callback derives the wheel and both
            ' sliders from the picked colour, including its alpha.
            SelectedColorWithAlpha = Color.FromArgb(clr.A, clr.R, clr.G, clr.B)
        End If
    End Sub

    ''' <summary>
    ''' On Return the text is tried in this order: exact known name, case-insensitive name, name
    ''' with spaces removed, then a name that contains the text. For example, "dark blue" matches a
    ''' name whose lowercase, space-free form is "darkblue". If no name matches, number lists and
    ''' hex codes are tried; anything else is ignored.
    ''' </summary>
    Private Sub ColorSearchTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Return Then
            ' Matches a number from 0 to 255. "1?[0-9]{1,2}" covers 0 to 199, "2[0-4][0-9]" covers
            ' 200 to 249, and "25[0-5]" covers 250 to 255, so "256" is rejected.
            Dim sPattern As String = "(1?[0-9]{1,2}|2[0-4][0-9]|25[0-5])"
            Dim kCol = _KnownColors.FirstOrDefault(Function(c) c.Name = ColorSearchTextBox.Text)
            If kCol Is Nothing Then
                kCol = _KnownColors.FirstOrDefault(Function(c) c.NameLower = ColorSearchTextBox.Text.ToLower())

            End If
            If kCol Is Nothing Then
                kCol = _KnownColors.FirstOrDefault(Function(c) c.NameLower.Replace(" ", "") = ColorSearchTextBox.Text.ToLower().Replace(" ", ""))
            End If
            If kCol Is Nothing Then
                kCol = _KnownColors.FirstOrDefault(Function(c) c.NameLower.Replace(" ", "").Contains(ColorSearchTextBox.Text.ToLower().Replace(" ", "")))
            End If
            If kCol IsNot Nothing Then
                SelectedColorWithAlpha = kCol.Color

            Else
                ' Three or four comma-separated numbers, with spaces allowed around the commas.
                ' The text is not trimmed first, so leading or trailing spaces fail this test.
                If Regex.IsMatch(ColorSearchTextBox.Text, "^" & sPattern & "\s*,\s*" & sPattern & "\s*,\s*" & sPattern & "(\s*,\s*" & sPattern & ")?$") Then
                    SelectedColorWithAlpha = ToColor(ColorSearchTextBox.Text)
                ElseIf Regex.IsMatch(ColorSearchTextBox.Text.Trim(), "^#[0-9A-F]{6}([0-9A-F]{2})?$", RegexOptions.IgnoreCase) Then
                    SelectedColorWithAlpha = CType(ColorConverter.ConvertFromString(ColorSearchTextBox.Text.Trim()), Color)
                End If


            End If

        End If
    End Sub
    ''' <summary>
    ''' Three numbers give an opaque colour; with four, the first is alpha. For example, "128, 255,
    ''' 0, 0" gives half-transparent red. The regex check before the call guarantees three or four
    ''' numbers, each in byte range.
    ''' </summary>
    Private Function ToColor(ByVal colorText As String) As Color
        Dim sNumbers = colorText.Split(","c)
        Dim bNumbers As Byte() = sNumbers.Select(Function(sFragment) Byte.Parse(sFragment.Trim())).ToArray()
        Dim result As New Color
        Select Case bNumbers.Length
            Case 3
                result = Color.FromArgb(255, bNumbers(0), bNumbers(1), bNumbers(2))
            Case 4
                result = Color.FromArgb(bNumbers(0), bNumbers(1), bNumbers(2), bNumbers(3))
        End Select
        Return result
    End Function

    Private Sub KnownColorsListBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If KnownColorsListBox.SelectedItem IsNot Nothing Then
            ' An empty selection is skipped, because the change callback clears the selection when
            ' the colour is not a known one.
            SetCurrentValue(SelectedColorWithAlphaProperty, CType(KnownColorsListBox.SelectedItem, KnownColor).Color)

        End If
    End Sub
    Private Sub FilterTextBox_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        FilterTextBox.SelectAll()
    End Sub
    ''' <summary>
    ''' Case-insensitive substring match on the lowercase name; an empty filter accepts every item.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)

        If String.IsNullOrEmpty(FilterTextBox.Text) Then
            e.Accepted = True
        Else
            e.Accepted = CType(e.Item, KnownColor).NameLower.Contains(FilterTextBox.Text.ToLower())
        End If
    End Sub

    Private Sub ColorSearchTextBox_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ColorSearchTextBox.SelectAll()
    End Sub
    Private Sub FilterTextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If Not _SelectedColorWithAlphaSetInternally Then
            ' Refreshing the view reruns CollectionViewSource_Filter over every known colour. The
            ' refresh is skipped while an internal colour update is in progress.
            CType(Resources("KnownColorsSource"), CollectionViewSource).View.Refresh()
        End If
    End Sub
End Class
