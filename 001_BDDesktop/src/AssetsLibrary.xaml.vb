Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM
Imports System.Windows.Input

''' <summary>
''' Interaction logic for AssetsLibrary.xaml
''' </summary>
Partial Public Class AssetsLibrary

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Double-clicking a folder opens it through CurrentFolder, and double-clicking any other
    ''' asset copies it onto the badge. The item's DataContext must be an AssetItem.
    ''' </summary>
    Private Sub ListBoxItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim m As AssetsLibraryVM = CType(DataContext, AssetsLibraryVM)
        Dim o As AssetItem = CType(CType(sender, ListBoxItem).DataContext, AssetItem)
        If o.IsFolder Then
            m.CurrentFolder = o.Path
        Else
            m.CopyToDrawingCommand.Execute(o)
        End If
    End Sub

    ''' <summary>
    ''' Saves the drawing's selected objects as a new asset in the current folder.
    ''' </summary>
    Private Sub AddAsset_Click(sender As Object, e As RoutedEventArgs)
        Dim m As AssetsLibraryVM = CType(DataContext, AssetsLibraryVM)
        Dim objs = m.Drawing?.Selection.CurrentSelection.ToArray()
        If m.AddAssetCommand.CanExecute(objs) Then m.AddAssetCommand.Execute(objs)
    End Sub
End Class
