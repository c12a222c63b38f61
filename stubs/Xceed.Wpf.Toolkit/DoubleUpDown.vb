' Stand-in for the Extended WPF Toolkit's DoubleUpDown: a text box for a number with up and down
' buttons that step it by Increment, kept between Minimum and Maximum and shown with FormatString.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' The toolkit's DoubleUpDown is a templated Control, whereas this stub is a UserControl that
    ''' builds its text box and two repeat buttons in code and sets them as Content. A
    ''' ControlTemplate or style aimed at the toolkit control's template parts therefore has no
    ''' effect here.
    ''' </summary>
    Public Class DoubleUpDown
        Inherits UserControl

        Private ReadOnly _TextBox As New TextBox
        ' Set while Text is written from Value, or Value from Text, so neither writes back.
        Private _Formatting As Boolean
        Private _Parsing As Boolean

        Shared Sub New()
            BorderThicknessProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(New Thickness(1)))
            BorderBrushProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(SystemColors.ControlDarkBrush))
            BackgroundProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(SystemColors.WindowBrush))
        End Sub

        Public Sub New()
            _TextBox.BorderThickness = New Thickness(0)
            _TextBox.Background = Brushes.Transparent
            _TextBox.VerticalContentAlignment = VerticalAlignment.Center
            _TextBox.SetBinding(TextBox.TextProperty, New Binding(NameOf(Text)) With {.Source = Me, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
            _TextBox.SetBinding(TextBox.TextAlignmentProperty, New Binding(NameOf(TextAlignment)) With {.Source = Me})
            AddHandler _TextBox.LostKeyboardFocus, Sub() ShowValue()
            AddHandler _TextBox.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                             If e.Key = Key.Enter Then ShowValue()
                                         End Sub

            Dim l_Up = SpinButton("M0,4 L4,0 L8,4 Z", 1)
            Dim l_Down = SpinButton("M0,0 L8,0 L4,4 Z", -1)
            Dim l_Buttons As New UniformGrid With {.Rows = 2, .Columns = 1}
            l_Buttons.Children.Add(l_Up)
            l_Buttons.Children.Add(l_Down)

            Dim l_Grid As New Grid
            l_Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            l_Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Grid.SetColumn(l_Buttons, 1)
            l_Grid.Children.Add(_TextBox)
            l_Grid.Children.Add(l_Buttons)
            Content = l_Grid
        End Sub

        Private Function SpinButton(arrow As String, direction As Integer) As RepeatButton
            Dim l_Arrow As New Path With {.Data = Geometry.Parse(arrow), .Stretch = Stretch.None, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            l_Arrow.SetBinding(Shape.FillProperty, New Binding(NameOf(Foreground)) With {.Source = Me})
            Dim l_Button As New RepeatButton With {.Content = l_Arrow, .Width = 16, .Padding = New Thickness(0), .Focusable = False}
            AddHandler l_Button.Click, Sub() Spin(direction)
            Return l_Button
        End Function

        Private Sub Spin(direction As Integer)
            Dim l_Start As Double = If(Value, Math.Max(0, Minimum))
            SetCurrentValue(ValueProperty, CType(l_Start + direction * Increment, Double?))
        End Sub

        ''' <summary>Writes Value into Text with FormatString.</summary>
        Private Sub ShowValue()
            _Formatting = True
            Try
                SetCurrentValue(TextProperty, If(Value.HasValue, Value.Value.ToString(FormatString, CultureInfo.CurrentCulture), ""))
            Finally
                _Formatting = False
            End Try
        End Sub

#Region " Properties "

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Value), GetType(Double?), GetType(DoubleUpDown),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged, AddressOf CoerceToLimits))

        Public Property Value As Double?
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Double?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Private Shared Function CoerceToLimits(d As DependencyObject, baseValue As Object) As Object
            Dim l_Control = DirectCast(d, DoubleUpDown)
            Dim l_Value = DirectCast(baseValue, Double?)
            If Not l_Value.HasValue Then Return baseValue
            Return CType(Math.Max(l_Control.Minimum, Math.Min(l_Control.Maximum, l_Value.Value)), Double?)
        End Function

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim l_Control = DirectCast(d, DoubleUpDown)
            If Not l_Control._Parsing Then l_Control.ShowValue()
        End Sub

        ''' <summary>The text shown; typing a number into it sets Value.</summary>
        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Text), GetType(String), GetType(DoubleUpDown),
                                        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnTextChanged))

        Public Property Text As String
            Get
                Return GetValue(TextProperty)
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Private Shared Sub OnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim l_Control = DirectCast(d, DoubleUpDown)
            If l_Control._Formatting Then Exit Sub
            Dim l_Text = CStr(e.NewValue)
            Dim l_Value As Double
            l_Control._Parsing = True
            Try
                If String.IsNullOrWhiteSpace(l_Text) Then
                    l_Control.SetCurrentValue(ValueProperty, Nothing)
                ElseIf Double.TryParse(l_Text, NumberStyles.Any, CultureInfo.CurrentCulture, l_Value) Then
                    l_Control.SetCurrentValue(ValueProperty, CType(l_Value, Double?))
                End If
            Finally
                l_Control._Parsing = False
            End Try
        End Sub

        Public Shared ReadOnly IncrementProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Increment), GetType(Double), GetType(DoubleUpDown), New FrameworkPropertyMetadata(1.0))

        Public Property Increment As Double
            Get
                Return GetValue(IncrementProperty)
            End Get
            Set(value As Double)
                SetValue(IncrementProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MinimumProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Minimum), GetType(Double), GetType(DoubleUpDown), New FrameworkPropertyMetadata(Double.MinValue, AddressOf OnLimitChanged))

        Public Property Minimum As Double
            Get
                Return GetValue(MinimumProperty)
            End Get
            Set(value As Double)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MaximumProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Maximum), GetType(Double), GetType(DoubleUpDown), New FrameworkPropertyMetadata(Double.MaxValue, AddressOf OnLimitChanged))

        Public Property Maximum As Double
            Get
                Return GetValue(MaximumProperty)
            End Get
            Set(value As Double)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Private Shared Sub OnLimitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            d.CoerceValue(ValueProperty)
        End Sub

        ''' <summary>A numeric format string such as "N2"; empty shows the value as it is.</summary>
        Public Shared ReadOnly FormatStringProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(FormatString), GetType(String), GetType(DoubleUpDown), New FrameworkPropertyMetadata("", AddressOf OnFormatStringChanged))

        Public Property FormatString As String
            Get
                Return GetValue(FormatStringProperty)
            End Get
            Set(value As String)
                SetValue(FormatStringProperty, value)
            End Set
        End Property

        Private Shared Sub OnFormatStringChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DoubleUpDown).ShowValue()
        End Sub

        Public Shared ReadOnly TextAlignmentProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(TextAlignment), GetType(TextAlignment), GetType(DoubleUpDown), New FrameworkPropertyMetadata(TextAlignment.Left))

        Public Property TextAlignment As TextAlignment
            Get
                Return GetValue(TextAlignmentProperty)
            End Get
            Set(value As TextAlignment)
                SetValue(TextAlignmentProperty, value)
            End Set
        End Property

#End Region

    End Class

End Namespace
