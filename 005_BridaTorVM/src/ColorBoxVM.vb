' Drives a color-editing tool pane from the current drawing's selection: it decides which color
' tabs show, how they are captioned and which tab opens. While a drawing is attached, its
' PropertyChanged events are watched, and each change to Selection re-announces every derived
' property so bound views query them again. The detach in OnDrawingChanging and the attach in
' OnDrawingChanged must pair up so that only the current drawing is listened to. Each derived
' property reads Drawing.Selection afresh on every get and keeps no state of its own.
Imports System.ComponentModel

Public Class ColorBoxVM
    Inherits ToolVM

    Public Const ToolContentId As String = "ColorBoxTool"

    Public Sub New(ByVal mainVM As MainWindowVM)
        MyBase.New(mainVM, "Color Box")
        ContentId = ToolContentId
    End Sub

    ''' <summary>
    ''' Runs while Drawing still refers to the outgoing drawing. Removing the handler here stops a
    ''' drawing that is no longer shown from refreshing this pane.
    ''' </summary>
    Protected Overrides Sub OnDrawingChanging()
        MyBase.OnDrawingChanging()

        If Drawing IsNot Nothing Then
            RemoveHandler Drawing.PropertyChanged, AddressOf UpdateColorBox
        End If
    End Sub

    ''' <summary>
    ''' Drawing now refers to the new drawing, so the handler is attached to it. A Nothing drawing
    ''' gets no handler.
    ''' </summary>
    Protected Overrides Sub OnDrawingChanged(ByVal value As DrawingVM)
        MyBase.OnDrawingChanged(value)

        If Drawing IsNot Nothing Then
            AddHandler Drawing.PropertyChanged, AddressOf UpdateColorBox
        End If
    End Sub

    ''' <summary>
    ''' Only Selection matters here. All seven properties below are computed from it, so one
    ''' Selection change invalidates them together.
    ''' </summary>
    Private Sub UpdateColorBox(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Selection" Then
            RaisePropertyChanged("EntireColorPaneVisibility")
            RaisePropertyChanged("FillHeader")
            RaisePropertyChanged("BorderHeader")
            RaisePropertyChanged("FillVisibility")
            RaisePropertyChanged("BorderVisibility")
            RaisePropertyChanged("OpacityMaskVisibility")
            RaisePropertyChanged("SelectedColorTab")
        End If
    End Sub

    ''' <summary>
    ''' Opens the first visible tab in the order Fill 0, Border 1, Opacity mask 2, and returns -1
    ''' when none applies. For example, a Line selection has no fill but has a border, so it returns
    ''' 1, and an Image returns 2.
    ''' </summary>
    Public ReadOnly Property SelectedColorTab() As Integer
        Get
            If Not EntireColorPaneVisibility Then
                Return -1
            ElseIf FillVisibility Then
                Return 0
            ElseIf BorderVisibility Then
                Return 1
            ElseIf OpacityMaskVisibility Then
                Return 2
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shape and its subclasses match through IsAssignableFrom, while Label and Barcode must match
    ''' exactly. A Label's fill is captioned Background and other matches Fill; an empty or
    ''' unmatched selection gives an empty string.
    ''' </summary>
    Public ReadOnly Property FillHeader() As String
        Get
            If Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 Then
                If Drawing.Selection.Type Is GetType(Label) Then
                    Return "Background"
                End If

                If GetType(Shape).IsAssignableFrom(Drawing.Selection.Type) OrElse Drawing.Selection.Type Is GetType(Barcode) Then
                    Return "Fill"
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Uses the same tests as FillHeader, plus Line, which gets Stroke. A Label's border tab is
    ''' captioned Text Color.
    ''' </summary>
    Public ReadOnly Property BorderHeader() As String
        Get
            If Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 Then
                If Drawing.Selection.Type Is GetType(Label) Then
                    Return "Text Color"
                End If

                If GetType(Shape).IsAssignableFrom(Drawing.Selection.Type) OrElse Drawing.Selection.Type Is GetType(Barcode) Then
                    Return "Outline"
                End If

                If Drawing.Selection.Type Is GetType(Line) Then
                    Return "Stroke"
                End If
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property FillVisibility() As Boolean
        Get
            If Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 Then
                Return GetType(Shape).IsAssignableFrom(Drawing.Selection.Type) OrElse Drawing.Selection.Type Is GetType(Barcode) OrElse Drawing.Selection.Type Is GetType(Label)
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property BorderVisibility() As Boolean
        Get
            If Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 Then
                Return GetType(Shape).IsAssignableFrom(Drawing.Selection.Type) OrElse Drawing.Selection.Type Is GetType(Barcode) OrElse Drawing.Selection.Type Is GetType(Label) OrElse Drawing.Selection.Type Is GetType(Line)
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property OpacityMaskVisibility() As Boolean
        Get
            If Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 Then
                Return Drawing.Selection.Type Is GetType(Image)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The pane is hidden unless a non-empty selection shows at least one of the three tabs, so a
    ''' pane for only a Line or only an Image still appears.
    ''' </summary>
    Public ReadOnly Property EntireColorPaneVisibility() As Boolean
        Get
            Return Drawing IsNot Nothing AndAlso Drawing.Selection IsNot Nothing AndAlso Drawing.Selection.Length > 0 AndAlso (FillVisibility OrElse BorderVisibility OrElse OpacityMaskVisibility)
        End Get
    End Property
End Class
