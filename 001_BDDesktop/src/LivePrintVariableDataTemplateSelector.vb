' Picks the editor template for each live-print variable from its EditableKeyValue.ValueType,
' using five template properties set by whoever creates the selector. A Nothing item, an item of
' another type, or an unlisted value type falls back to TextBoxDT.
Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM

Public Class LivePrintVariableDataTemplateSelector
    Inherits DataTemplateSelector
    ''' <summary>
    ''' Each template property is a plain field with no change notification; a template that was
    ''' never assigned is returned as Nothing.
    ''' </summary>
    Private _TextBoxDT As DataTemplate
    Public Property TextBoxDT As DataTemplate
        Get
            Return _TextBoxDT
        End Get
        Set(value As DataTemplate)
            _TextBoxDT = value
        End Set
    End Property

    Private _DropDownDT As DataTemplate
    Public Property DropDownDT As DataTemplate
        Get
            Return _DropDownDT
        End Get
        Set(value As DataTemplate)
            _DropDownDT = value
        End Set
    End Property

    Private _DatePickerDT As DataTemplate
    Public Property DatePickerDT As DataTemplate
        Get
            Return _DatePickerDT
        End Get
        Set(value As DataTemplate)
            _DatePickerDT = value
        End Set
    End Property

    Private _CheckBoxDT As DataTemplate
    Public Property CheckBoxDT As DataTemplate
        Get
            Return _CheckBoxDT
        End Get
        Set(value As DataTemplate)
            _CheckBoxDT = value
        End Set
    End Property

    Private _ImageDT As DataTemplate
    Public Property ImageDT As DataTemplate
        Get
            Return _ImageDT
        End Get
        Set(value As DataTemplate)
            _ImageDT = value
        End Set
    End Property

    ''' <summary>
    ''' The container argument is not consulted; the choice rests only on the item.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' TypeOf is False for Nothing, so the first check adds nothing beyond the type test.
        If item IsNot Nothing AndAlso TypeOf item Is EditableKeyValue Then
            Select Case CType(item, EditableKeyValue).ValueType
                Case EditableValueType.CheckBox
                    Return CheckBoxDT
                Case EditableValueType.Date
                    Return DatePickerDT
                Case EditableValueType.List
                    Return DropDownDT
                Case EditableValueType.Text
                    Return TextBoxDT
                Case EditableValueType.Image
                    Return ImageDT
                ' Value types not named above also get the text box.
                Case Else
                    Return TextBoxDT
            End Select
        Else
            Return TextBoxDT
        End If
    End Function
End Class
