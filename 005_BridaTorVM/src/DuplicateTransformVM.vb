' Creates repeated, progressively changed copies of the selected drawing objects. For each
' rectangular object in the selection it adds Count clones. The first clone is offset from the
' source by one step of each value (location, size, rotation, font size, numeric text, fill
' color), and each following clone by one more step. One undo state is then saved for that source
' object. ColorDelta holds a color as four integer channels so a step can be negative, and its
' addition clamps each channel to 0 to 255.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports System.Runtime.Serialization
Imports System.Windows.Media
Imports System.Xml.Serialization

Public Class DuplicateTransformVM : Inherits ToolVM
    Public Const ToolContentId As String = "DuplicateTransformTool"
    ''' <summary>
    ''' Number of copies per selected object; zero or a negative count adds none, though the state
    ''' is still saved.
    ''' </summary>
    Private _Count As Integer = 12
    Public Property Count As Integer
        Get
            Return _Count
        End Get
        Set(value As Integer)
            [Set](Of Integer)(NameOf(Count), _Count, value)
        End Set
    End Property
    Private _Location As New PointClass(0.0, 0.0)
    Public Property Location As PointClass
        Get
            Return _Location
        End Get
        Set(value As PointClass)
            If Not _Location.Equals(value) Then
                _Location = value
                RaisePropertyChanged(NameOf(Location))
            End If

        End Set
    End Property
    Private _Size As New SizeClass(0.0, 0.0)
    Public Property Size As SizeClass
        Get
            Return _Size
        End Get
        Set(value As SizeClass)
            If Not _Size.Equals(value) Then
                _Size = value
                RaisePropertyChanged(NameOf(Size))
            End If
        End Set
    End Property

    Private _RotationAngle As Integer = 0
    Public Property RotationAngle As Integer
        Get
            Return _RotationAngle
        End Get
        Set(value As Integer)
            [Set](Of Integer)(NameOf(RotationAngle), _RotationAngle, value)
        End Set
    End Property

    Private _FontSize As Integer = 0
    Public Property FontSize As Integer
        Get
            Return _FontSize
        End Get
        Set(value As Integer)
            [Set](Of Integer)(NameOf(FontSize), _FontSize, value)
        End Set
    End Property
    ''' <summary>
    ''' Step added to label text that reads as a number, so text "5" with step 1 gives "6", "7" and
    ''' so on.
    ''' </summary>
    Private _TextValue As Integer = 0
    Public Property TextValue As Integer
        Get
            Return _TextValue
        End Get
        Set(value As Integer)
            [Set](Of Integer)(NameOf(TextValue), _TextValue, value)
        End Set
    End Property

    ''' <summary>
    ''' The zero default leaves the fill color of every copy equal to the source's.
    ''' </summary>
    Private _Color As New ColorDelta With {.Alpha = 0, .Blue = 0, .Green = 0, .Red = 0}
    Public Property Color As ColorDelta
        Get
            Return _Color
        End Get
        Set(value As ColorDelta)
            [Set](Of ColorDelta)(NameOf(Color), _Color, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New(Nothing, "DuplicateTransform")
        ApplyCommand = New RelayCommand(AddressOf ApplyCommand_Executed, Function() _Drawing IsNot Nothing, False)
    End Sub
    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Duplicate Transform")
        ApplyCommand = New RelayCommand(AddressOf ApplyCommand_Executed, Function() _Drawing IsNot Nothing, False)
        ContentId = ToolContentId
    End Sub
    ''' <summary>
    ''' The move and size deltas are shown in the unit, so they are announced again.
    ''' </summary>
    Protected Overrides Sub OnUnitChanged()
        RaisePropertyChanged(NameOf(Location))
        RaisePropertyChanged(NameOf(Size))
    End Sub
    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        ApplyCommand.RaiseCanExecuteChanged()
    End Sub
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ApplyCommand As RelayCommand

    Private Sub ApplyCommand_Executed()
        If Drawing IsNot Nothing Then
            Dim DObjs = Drawing.Selection.CurrentSelection
            For Each dObjBase In DObjs
                ' Objects that are not rectangular are skipped.
                If TypeOf dObjBase Is RectangularObject Then
                    Dim dObj = CType(dObjBase, RectangularObject)
                    ' Values for the first copy are the source plus one step. For example, a
                    ' source at (0,0) with step (10,0) and Count 3 gives copies at (10,0), (20,0)
                    ' and (30,0).
                    Dim loc As PointClass = dObj.Location + _Location
                    Dim objSize As SizeClass = dObj.Size + _Size
                    ' Rotation wraps at 360, so 350 plus a step of 30 gives 20. VB Mod keeps the
                    ' sign of the left side, so a negative total stays negative: 10 plus -30 gives
                    ' -20.
                    Dim rot As Double = (dObj.Rotation + _RotationAngle) Mod 360
                    Dim fs As Double = 0
                    Dim txt As Double = 0
                    Dim txtD As Double = 0
                    ' Stays Nothing unless the source has a solid color fill.
                    Dim col As ColorDelta = Nothing

                    If TypeOf dObjBase Is Label Then
                        Dim srcLabel = CType(dObj, Label)
                        fs = srcLabel.FontSize + _FontSize
                        ' Label text is converted implicitly. Only text that IsNumeric accepts is
                        ' stepped, and the same step is applied to DesignerText.
                        If IsNumeric(srcLabel.Text) Then txt = srcLabel.Text + _TextValue
                        If IsNumeric(srcLabel.DesignerText) Then txtD = srcLabel.DesignerText + _TextValue
                        If TypeOf srcLabel.Fill Is SolidColorBrush Then
                            Dim scb = CType(srcLabel.Fill, SolidColorBrush)
                            col = New ColorDelta(scb.Color) + _Color
                        End If
                    ElseIf TypeOf dObjBase Is Shape Then
                        Dim srcShape = CType(dObj, Shape)
                        If TypeOf srcShape.Fill Is SolidColorBrush Then
                            Dim scb = CType(srcShape.Fill, SolidColorBrush)
                            col = New ColorDelta(scb.Color) + _Color
                        End If
                    End If

                    For i As Integer = 0 To Count - 1
                        ' Each copy is a clone, so every property not set here keeps the source's
                        ' value. The clone's text equals the source's, so the IsNumeric checks
                        ' below match the ones made on the source.
                        Dim newObj = CType(dObj.Clone, RectangularObject)
                        newObj.Location = loc
                        newObj.Size = objSize
                        newObj.Rotation = rot
                        If TypeOf newObj Is Label Then
                            Dim nlabel = CType(newObj, Label)
                            nlabel.FontSize = fs
                            If IsNumeric(nlabel.Text) Then nlabel.Text = txt.ToString
                            If IsNumeric(nlabel.DesignerText) Then nlabel.DesignerText = txtD.ToString

                            If TypeOf nlabel.Fill Is SolidColorBrush Then
                                nlabel.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(col.Alpha, col.Red, col.Green, col.Blue))
                            End If
                        ElseIf TypeOf newObj Is Shape Then
                            Dim newShape = CType(newObj, Shape)
                            If TypeOf newShape.Fill Is SolidColorBrush Then
                                newShape.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(col.Alpha, col.Red, col.Green, col.Blue))
                            End If
                        End If
                        ' Advance every running value by one step for the next copy.
                        loc += _Location
                        objSize += _Size
                        rot += _RotationAngle
                        rot = rot Mod 360
                        fs += _FontSize
                        txt += _TextValue
                        txtD += _TextValue
                        col += _Color

                        Drawing.AddDrawingObjectCommand.Execute(New Tuple(Of DrawingObject, Boolean)(newObj, False))
                    Next
                    ' One saved state per source object, after all of its copies have been added.
                    Drawing.SaveStateAndMarkDirty(Nothing, "", "Duplicate transform applied")
                End If
            Next

        End If
    End Sub

End Class
''' <summary>
''' Color expressed as plain integers per channel, so it can carry negative steps as well as actual
''' colors.
''' </summary>
Public Class ColorDelta
    Private _Red As Integer
    Public Property Red As Integer
        Get
            Return _Red
        End Get
        Set(value As Integer)
            _Red = value
        End Set
    End Property
    Private _Green As Integer
    Public Property Green As Integer
        Get
            Return _Green
        End Get
        Set(value As Integer)
            _Green = value
        End Set
    End Property
    Private _Blue As Integer
    Public Property Blue As Integer
        Get
            Return _Blue
        End Get
        Set(value As Integer)
            _Blue = value
        End Set
    End Property
    Private _Alpha As Integer
    Public Property Alpha As Integer
        Get
            Return _Alpha
        End Get
        Set(value As Integer)
            _Alpha = value
        End Set
    End Property

    Public Sub New()

    End Sub
    Public Sub New(c As Color)
        Red = c.R
        Green = c.G
        Blue = c.B
        Alpha = c.A
    End Sub

    ''' <summary>
    ''' Adds channel by channel and clamps each result to 0 to 255: red 250 plus 10 gives 255, and
    ''' 100 plus -30 gives 70. If any exception is raised, for instance because an operand is
    ''' Nothing, the result is Nothing.
    ''' </summary>
    Public Shared Operator +(a As ColorDelta, b As ColorDelta) As ColorDelta
        Dim result As ColorDelta = Nothing
        Try
            result = New ColorDelta With {
                .Alpha = Math.Max(0, Math.Min(255, a.Alpha + b.Alpha)),
                .Red = Math.Max(0, Math.Min(255, a.Red + b.Red)),
                .Green = Math.Max(0, Math.Min(255, a.Green + b.Green)),
                .Blue = Math.Max(0, Math.Min(255, a.Blue + b.Blue))
            }
        Catch ex As Exception
            'values outside of range resulted in OverflowException
        End Try
        Return result
    End Operator
End Class
