' Picks the DataTemplate for a DrawingObject by looking up a resource key built from its Type
' value. Labels, magstripes, barcodes and images get a Readonly-prefixed key, and the container's
' hit testing is turned off.
Imports System.Windows
Imports System.Windows.Controls

Public Class AlbumItemContentTemplateSelector
	Inherits DataTemplateSelector
	Public Overloads Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate

		If item Is Nothing Then
			Return MyBase.SelectTemplate(item, container)
		ElseIf TypeOf item Is BridaTor.VM.DrawingObject Then
			' For example, a Type value of "X" gives the key "XDataTemplate", and the four listed
			' classes then get "ReadonlyXDataTemplate".
			Dim stKey As String = CType(item, BridaTor.VM.DrawingObject).Type & "DataTemplate"
			If TypeOf item Is BridaTor.VM.Label OrElse TypeOf item Is BridaTor.VM.Magstripe OrElse TypeOf item Is BridaTor.VM.Barcode OrElse TypeOf item Is BridaTor.VM.Image Then
				stKey = "Readonly" & stKey
			End If
			' FindResource searches up from the container and throws if no resource has this key;
			' the cast requires the container to be a FrameworkElement.
			Dim dt As DataTemplate = CType(CType(container, FrameworkElement).FindResource(stKey), DataTemplate)
			' The container that shows the content is what stops taking hits.
			Dim fe As FrameworkElement = TryCast(container, FrameworkElement)
			If fe IsNot Nothing Then
				fe.IsHitTestVisible = False
			End If
			Return dt
		Else
			' Any item that is not Nothing and is not a DrawingObject throws here.
			Throw New Exception("Type of item must be DrawingObject. Current Type is: " & item.GetType().ToString)
		End If
	End Function
End Class
