' Stand-in for AvalonDock: writes and reads a DockingManager's layout as XML. The file lists the
' documents and the shown panes, then, as the last element of the root, the hidden panes:
'   <LayoutRoot>
'     <RootPanel>
'       <LayoutDocumentPane><LayoutDocument ContentId="..." Title="..." /></LayoutDocumentPane>
'       <LayoutAnchorablePane><LayoutAnchorable ContentId="..." Title="..." IsSelected="True" /></LayoutAnchorablePane>
'     </RootPanel>
'     <Hidden><LayoutAnchorable ContentId="..." Title="..." /></Hidden>
'   </LayoutRoot>
' Reading it back shows or hides each pane that LayoutSerializationCallback gives a content for.
' Documents are not reopened from a layout, and other elements are skipped.
Imports System.Xml.Linq
Imports Xceed.Wpf.AvalonDock.Controls
Imports Xceed.Wpf.AvalonDock.Layout

Namespace Xceed.Wpf.AvalonDock.Layout.Serialization

    Public Class LayoutSerializationCallbackEventArgs
        Inherits EventArgs

        Public Sub New(model As LayoutContent)
            Me.Model = model
        End Sub

        ''' <summary>The recorded pane.</summary>
        Public ReadOnly Property Model As LayoutContent

        ''' <summary>The item of AnchorablesSource the pane shows; left Nothing, the pane is skipped.</summary>
        Public Property Content As Object

    End Class

    Public Class XmlLayoutSerializer

        Private ReadOnly _Manager As DockingManager

        Public Sub New(manager As DockingManager)
            _Manager = manager
        End Sub

        Public Event LayoutSerializationCallback As EventHandler(Of LayoutSerializationCallbackEventArgs)

        Public Sub Serialize(filepath As String)
            Dim l_Documents As New XElement("LayoutDocumentPane")
            For Each l_Entry In _Manager.DocumentItems()
                l_Documents.Add(ItemElement("LayoutDocument", l_Entry.Item2))
            Next
            Dim l_Shown As New XElement("LayoutAnchorablePane")
            Dim l_Hidden As New XElement("Hidden")
            For Each l_Entry In _Manager.AnchorableItems()
                ' A pane whose tab was never made has no recorded name.
                If l_Entry.Item2 Is Nothing Then Continue For
                If l_Entry.Item2.IsVisible Then
                    l_Shown.Add(ItemElement("LayoutAnchorable", l_Entry.Item2))
                Else
                    l_Hidden.Add(ItemElement("LayoutAnchorable", l_Entry.Item2))
                End If
            Next
            Dim l_Root As New XElement("LayoutRoot", New XElement("RootPanel", l_Documents, l_Shown), l_Hidden)
            l_Root.Save(filepath)
        End Sub

        Private Shared Function ItemElement(name As String, item As LayoutItem) As XElement
            Dim l_Element As New XElement(name)
            If item Is Nothing Then Return l_Element
            If item.ContentId IsNot Nothing Then l_Element.SetAttributeValue("ContentId", item.ContentId)
            If item.Title IsNot Nothing Then l_Element.SetAttributeValue("Title", item.Title)
            If item.IsSelected Then l_Element.SetAttributeValue("IsSelected", True)
            Return l_Element
        End Function

        Public Sub Deserialize(filepath As String)
            Dim l_Root = XElement.Load(filepath)
            For Each l_Pane In l_Root.Descendants("LayoutAnchorablePane")
                For Each l_Element In l_Pane.Elements("LayoutAnchorable")
                    Restore(l_Element, True)
                Next
            Next
            Dim l_Hidden = l_Root.Element("Hidden")
            If l_Hidden IsNot Nothing Then
                For Each l_Element In l_Hidden.Elements("LayoutAnchorable")
                    Restore(l_Element, False)
                Next
            End If
        End Sub

        Private Sub Restore(element As XElement, visible As Boolean)
            Dim l_Args As New LayoutSerializationCallbackEventArgs(New LayoutContent With {.ContentId = CStr(element.Attribute("ContentId"))})
            RaiseEvent LayoutSerializationCallback(Me, l_Args)
            If l_Args.Content Is Nothing Then Exit Sub
            _Manager.SetPaneState(l_Args.Content, visible, CStr(element.Attribute("IsSelected")) = "true")
        End Sub

    End Class

End Namespace
