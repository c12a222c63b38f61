' Lays its children out as a three-column form: an Auto column for labels, a Star column for
' content, and an Auto column for ExpressionEditorButtons. Each content child that is added gets a
' new row, sized by its attached RowType, plus a generated TextBlock in column 0 bound to its
' attached Label. A button gets no row of its own and goes into the current last row, so it must
' be added right after the control it belongs to. Removing a child drops its generated label but
' leaves its row.
Imports System.Windows
Imports System.Windows.Controls

Public Class LabelControlGrid
    Inherits Grid

    ''' <summary>
    ''' Attached text shown in the child's generated label; the default of Nothing leaves the label
    ''' blank.
    ''' </summary>
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.RegisterAttached("Label", GetType(String), GetType(LabelControlGrid), New PropertyMetadata(Nothing))

    Public Shared Function GetLabel(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(LabelProperty)
    End Function

    Public Shared Sub SetLabel(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(LabelProperty, value)
    End Sub

    ''' <summary>
    ''' Attached unit for the child's row height. The row is always 1 of that unit, so Auto fits the
    ''' content and Star takes one share of the leftover space.
    ''' </summary>
    Public Shared ReadOnly RowTypeProperty As DependencyProperty = DependencyProperty.RegisterAttached("RowType", GetType(GridUnitType), GetType(LabelControlGrid), New PropertyMetadata(GridUnitType.Auto))

    Public Shared Function GetRowType(element As DependencyObject) As GridUnitType
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(RowTypeProperty)
    End Function

    Public Shared Sub SetRowType(element As DependencyObject, value As GridUnitType)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(RowTypeProperty, value)
    End Sub

    ''' <summary>
    ''' Holds each content child's generated label, so a child gets at most one label and that label
    ''' can be found again when the child is removed.
    ''' </summary>
    Private _Labels As New Dictionary(Of DependencyObject, TextBlock)

    Public Sub New()
        MyBase.New()
        Me.ColumnDefinitions.Add(New ColumnDefinition)
        Me.ColumnDefinitions.Add(New ColumnDefinition)
        Me.ColumnDefinitions.Add(New ColumnDefinition)
        Me.ColumnDefinitions(0).Width = New GridLength(1, GridUnitType.Auto)
        Me.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)
        Me.ColumnDefinitions(2).Width = New GridLength(1, GridUnitType.Auto)
    End Sub

    Protected Overrides Sub OnVisualChildrenChanged(visualAdded As DependencyObject, visualRemoved As DependencyObject)
        MyBase.OnVisualChildrenChanged(visualAdded, visualRemoved)

        If visualAdded IsNot Nothing Then
            'Skip the labels
            If Not (TypeOf visualAdded Is TextBlock AndAlso Convert.ToString(CType(visualAdded, TextBlock).Tag) = "SysLabel") Then
                ' A GridSplitter gets no column, row definition or label here, only the current
                ' last row at the end.
                If Not TypeOf visualAdded Is GridSplitter Then
                    'Is adorned with expression editor?
                    If TypeOf visualAdded Is ExpressionEditorButton Then
                        Grid.SetColumn(visualAdded, 2)
                    Else
                        ' Separators go in column 0 but still get a row and a label.
                        If TypeOf visualAdded Is Separator Then
                            Grid.SetColumn(visualAdded, 0)
                        Else
                            Grid.SetColumn(visualAdded, 1)
                        End If
                        Dim rowType As GridUnitType = GetRowType(visualAdded)
                        RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, rowType)})

                        If Not _Labels.ContainsKey(visualAdded) Then
                            Dim l As New TextBlock With {.Tag = "SysLabel"}
                            Dim b As New System.Windows.Data.Binding
                            b.Source = visualAdded
                            b.Path = New PropertyPath(LabelProperty)
                            l.SetBinding(TextBlock.TextProperty, b)
                            Grid.SetColumn(l, 0)
                            ' The label shares the row just added for its child.
                            Grid.SetRow(l, RowDefinitions.Count - 1)
                            Children.Add(l)
                            _Labels.Add(visualAdded, l)
                        End If

                    End If
                End If
                ' For example, a first TextBox lands in row 0, column 1; an ExpressionEditorButton
                ' added next adds no row, so it also lands in row 0, in column 2.
                Grid.SetRow(visualAdded, RowDefinitions.Count - 1)
            End If
        End If


        If visualRemoved IsNot Nothing Then
            ' Children in column 0, such as separators, are not looked up here. The generated
            ' label goes with its child; the row stays.
            If Grid.GetColumn(visualRemoved) <> 0 Then
                If _Labels.ContainsKey(visualRemoved) Then
                    Dim l As TextBlock = _Labels(visualRemoved)
                    _Labels.Remove(visualRemoved)
                    Children.Remove(l)
                End If
            End If
        End If
    End Sub
End Class
