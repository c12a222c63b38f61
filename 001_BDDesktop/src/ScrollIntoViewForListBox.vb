' Keeps a list box's selected item scrolled into view whenever the selection changes. The handler
' is added on attach and removed on detach, and the scroll is queued on the dispatcher instead of
' run immediately.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity

Public Class ScrollIntoViewForListBox
    Inherits Behavior(Of ListBox)

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler AssociatedObject.SelectionChanged, AddressOf AssociatedObject_SelectionChanged
    End Sub

    Public Sub AssociatedObject_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If TypeOf sender Is ListBox Then
            Dim listBox As ListBox = DirectCast(sender, ListBox)
            If listBox.SelectedItem IsNot Nothing Then
                ' Queuing lets the selection change finish first, and UpdateLayout brings layout
                ' up to date before ScrollIntoView runs.
                listBox.Dispatcher.BeginInvoke(
                    System.Windows.Threading.DispatcherPriority.Normal,
                    New Action(Sub()
                                   listBox.UpdateLayout()
                                   ' Checked again because the selection may be cleared between
                                   ' queuing and running.
                                   If listBox.SelectedItem IsNot Nothing Then
                                       listBox.ScrollIntoView(listBox.SelectedItem)
                                   End If
                               End Sub)
                    )
            End If
        End If
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        RemoveHandler AssociatedObject.SelectionChanged, AddressOf AssociatedObject_SelectionChanged
    End Sub
End Class
