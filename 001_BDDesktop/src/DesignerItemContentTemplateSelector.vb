Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Chooses the designer template of a drawing object by the key pattern of the read-only
''' viewer (AlbumItemContentTemplateSelector): the object's Type plus "DataTemplate", e.g. Type
''' "Rectangle" looks up "RectangleDataTemplate". Where the theme keeps only the "Readonly" form
''' of a type's template (Label, Magstripe, Barcode, Image), that one is used.
''' </summary>
Public Class DesignerItemContentTemplateSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        If TypeOf item Is BridaTor.VM.DrawingObject Then
            Dim key As String = CType(item, BridaTor.VM.DrawingObject).Type & "DataTemplate"
            Dim fe = TryCast(container, FrameworkElement)
            Dim dt As DataTemplate = Nothing
            If fe IsNot Nothing Then
                dt = TryCast(fe.TryFindResource(key), DataTemplate)
                If dt Is Nothing Then dt = TryCast(fe.TryFindResource("Readonly" & key), DataTemplate)
            ElseIf Application.Current IsNot Nothing Then
                dt = TryCast(Application.Current.TryFindResource(key), DataTemplate)
                If dt Is Nothing Then dt = TryCast(Application.Current.TryFindResource("Readonly" & key), DataTemplate)
            End If
            If dt IsNot Nothing Then Return dt
        End If
        Return MyBase.SelectTemplate(item, container)
    End Function
End Class
