' Chooses the properties-pane template for the current selection. It builds a resource key from
' the selection's type and looks that key up in the resources of the control that owns the
' presenter. Items that are not selections get no template.
Imports System.Windows

Public Class PropertiesPaneTemplateSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As Windows.DataTemplate

        If item Is Nothing Then
            Return Nothing
        End If

        Dim dataTemplateKey As String = ""

        If TypeOf item Is BridaTor.VM.Selection Then

            Dim selectionType As Type = CType(item, BridaTor.VM.Selection).Type
            If GetType(BridaTor.VM.DrawingObject).IsAssignableFrom(selectionType) Then
                ' Example: a selection whose type is a DrawingObject subclass named Foo yields the
                ' key FooPropertiesDataTemplate.
                dataTemplateKey = selectionType.Name & "PropertiesDataTemplate"
            Else
                dataTemplateKey = "DrawingPropertiesDataTemplate"
            End If


        End If

        If dataTemplateKey <> "" Then
            ' Expects the container to be a ContentPresenter templated by a ContentControl, or the
            ' casts throw. A key missing from those resources gives Nothing.
            Return CType(CType(container, ContentPresenter).TemplatedParent, ContentControl).Resources(dataTemplateKey)
        End If

        Return Nothing

    End Function

End Class
