Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Typing and picking from the list both end up in SelectedColorWithAlpha, and its change handler
''' then rewrites the text.
''' </summary>
Public Class ColorsComboBox
    Inherits ComboBox

    Public Sub New()

        InitializeComponent()

    End Sub

    ' Expose the array of KnownColor objects to the front-end's binding.
    Private _KnownColors As KnownColors = New KnownColors()

    Public ReadOnly Property KnownColors As KnownColors
        Get
            Return _KnownColors
        End Get
    End Property

    ' Wrap a real DependencyProperty with a .NET property.
    Public Shared ReadOnly SelectedColorWithAlphaProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedColorWithAlpha",
        GetType(Color),
        GetType(ColorsComboBox),
        New PropertyMetadata(Colors.Red, New PropertyChangedCallback(AddressOf SelectedColorWithAlphaChangedHandler)))

    Public Property SelectedColorWithAlpha As Color
        Get
            Return CType(GetValue(SelectedColorWithAlphaProperty), Color)
        End Get
        Set
            SetValue(SelectedColorWithAlphaProperty, Value)
        End Set
    End Property

    ' Called when the property changes to change the text field.
    Private Shared Sub SelectedColorWithAlphaChangedHandler(
       d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim combo = DirectCast(d, ColorsComboBox)
        Dim newColor = DirectCast(e.NewValue, Color)

        ' The match compares all four channels, so a named color with a different alpha shows as
        ' hex. When two entries share a color, the first name in the list wins.
        Dim match = combo._KnownColors.FirstOrDefault(Function(c) c.Color = newColor)
        ' This may be Nothing before the template is applied, so the calls below use the
        ' null-conditional operator.
        Dim searchBox = FindVisualChild(Of TextBox)(combo)

        ' An unnamed color shows as #AARRGGBB; for example, A 255, R 0, G 128, B 255 gives
        ' #FF0080FF.
        If match Is Nothing Then

            ' Set raw ARGB hex value.
            combo.Text = $"#{newColor.A.ToString("X2")}{newColor.R.ToString("X2")}{newColor.G.ToString("X2")}{newColor.B.ToString("X2")}"
            searchBox?.SelectAll() ' Allow the user to easily edit the raw value.

        Else

            combo.Text = match.Name
            searchBox?.SelectAll() ' Allow the user to easily edit the color name.

        End If

    End Sub

    Private Sub ComboBox_GotFocus(sender As Object, e As RoutedEventArgs)

        ' Show the list automatically whenever it has focus.
        IsDropDownOpen = True

        ' Focus on the search textbox.
        FindVisualChild(Of TextBox)(Me).Focus()

    End Sub

    Private Sub ComboBox_LostFocus(sender As Object, e As RoutedEventArgs)

        ' Hide the list.
        IsDropDownOpen = False

    End Sub

    ''' <summary>
    ''' The text must already have passed the numeric pattern. Three parts give an opaque color, and
    ''' four put alpha first. Any other count returns a default Color.
    ''' </summary>
    Private Function ToColor(colorText As String) As Color
        Dim fragments = colorText.Split(","c)
        Dim values = fragments.Select(Function(sFragment) Byte.Parse(sFragment.Trim())).ToArray()
        Select Case values.Length
            Case 3
                Return Color.FromArgb(255, values(0), values(1), values(2))
            Case 4
                Return Color.FromArgb(values(0), values(1), values(2), values(3))
        End Select
        Return New Color()
    End Function

    ' Okay to use Enter key to select currently highlighted text.
    Private Sub ComboBox_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Return Then

            ' Each number is limited to 0 to 255, so Byte.Parse in ToColor cannot overflow.
            Dim pattern = "(1?[0-9]{1,2}|2[0-4][0-9]|25[0-5])"

            ' Find exact color.
            Dim match = _KnownColors.FirstOrDefault(Function(c) c.Name = Text)

            ' ...or ignore case...
            If match Is Nothing Then match = _KnownColors.FirstOrDefault(Function(c) c.Name.ToLower = Text.ToLower)

            ' ...or ignore case and spaces...
            If match Is Nothing Then match = _KnownColors.FirstOrDefault(Function(c) c.Name.ToLower.Replace(" ", "") = Text.ToLower.Replace(" ", ""))

            ' ...or partial match!
            If match Is Nothing Then match = _KnownColors.FirstOrDefault(Function(c) c.Name.ToLower.Replace(" ", "").Contains(Text.ToLower.Replace(" ", "")))

            ' Names win over numbers and hex. The partial match runs last and takes the first name
            ' that contains the text, so a fragment resolves in list order. If no branch matches,
            ' the color stays unchanged.
            If match IsNot Nothing Then
                SelectedColorWithAlpha = match.Color
            ElseIf Regex.IsMatch(Text, $"^{pattern}\s*,\s*{pattern}\s*,\s*{pattern}(\s*,\s*{pattern})?$") Then
                SelectedColorWithAlpha = ToColor(Text)
            ElseIf Regex.IsMatch(Text.Trim, "^#[0-9A-F]{6}([0-9A-F]{2})?$", RegexOptions.IgnoreCase) Then
                ' This accepts #RRGGBB or #AARRGGBB, and the eight-digit form is read with alpha
                ' first.
                SelectedColorWithAlpha = DirectCast(ColorConverter.ConvertFromString(Text.Trim), Color)
            End If

        End If

    End Sub

    ' Useful for digging into the visual tree to look for a descendant of certain type.
    Public Shared Function FindVisualChild(Of T As System.Windows.DependencyObject)(obj As DependencyObject) As T

        ' The search is depth-first and returns the first descendant of type T, or Nothing if
        ' there is none.
        For i As Integer = 0 To Media.VisualTreeHelper.GetChildrenCount(obj) - 1

            Dim child = System.Windows.Media.VisualTreeHelper.GetChild(obj, i)

            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return DirectCast(child, T)
            Else
                Dim childOfChild = FindVisualChild(Of T)(child)

                If childOfChild IsNot Nothing Then
                    Return childOfChild
                End If
            End If

        Next

        Return Nothing
    End Function

    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' SelectedItem is Nothing when the selection is cleared, and every item is assumed to be a
        ' KnownColor.
        If Me.SelectedItem IsNot Nothing Then SelectedColorWithAlpha = DirectCast(Me.SelectedItem, KnownColor).Color

    End Sub

End Class
