' Stand-in for AvalonDock: a document or pane as a layout file records it.
Namespace Xceed.Wpf.AvalonDock.Layout

    Public Class LayoutContent

        ''' <summary>The name the layout file records the content by.</summary>
        Public Property ContentId As String

    End Class

End Namespace
