' Chooses the DataTemplate for a docked pane from the runtime type of its view model. Each
' view-model type maps to exactly one template property. An item matching none of the listed types
' gets the base selector's result, which is null for DataTemplateSelector.
Imports System.Windows
Imports System.Windows.Controls
Imports BridaTor.VM

Public Class PanesTemplateSelector
    Inherits DataTemplateSelector
    ''' <summary>
    ''' Each property holds the template for one view-model type; if one is left unset, panes of
    ''' that type receive Nothing from SelectTemplate.
    ''' </summary>
    Public Property FileViewTemplate As DataTemplate
    Public Property ExplorerViewTemplate As DataTemplate
    Public Property ColorBoxViewTemplate As DataTemplate
    Public Property PropertiesViewTemplate As DataTemplate
    Public Property ToolBoxViewTemplate As DataTemplate
    Public Property ActionHistoryViewTemplate As DataTemplate
    Public Property DataSourceViewTemplate As DataTemplate
    Public Property DataPreviewTemplate As DataTemplate
    Public Property AlbumTemplate As DataTemplate
    Public Property PageSetupTemplate As DataTemplate
    Public Property CamCaptureTemplate As DataTemplate
    Public Property PhotoManagerTemplate As DataTemplate
    Public Property DuplicateTransformTemplate As DataTemplate
    Public Property AssetsLibraryTemplate As DataTemplate

    Public Property LivePrintTemplate As DataTemplate

    ''' <summary>
    ''' Tests run in order and the first match wins, which matters only if one of these view-model
    ''' types derives from another.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As System.Windows.DataTemplate
        If TypeOf item Is DrawingVM Then
            ' Drawing documents use the template named FileViewTemplate.
            Return FileViewTemplate
        ElseIf TypeOf item Is ExplorerVM Then
            Return ExplorerViewTemplate
        ElseIf TypeOf item Is ColorBoxVM Then
            Return ColorBoxViewTemplate
        ElseIf TypeOf item Is PropertiesVM Then
            Return PropertiesViewTemplate
        ElseIf TypeOf item Is ToolBoxVM Then
            Return ToolBoxViewTemplate
        ElseIf TypeOf item Is ActionHistoryVM Then
            Return ActionHistoryViewTemplate
        ElseIf TypeOf item Is DataSourceSelectorVM Then
            Return DataSourceViewTemplate
        ElseIf TypeOf item Is DataPreviewVM Then
            Return DataPreviewTemplate
        ElseIf TypeOf item Is AlbumVM Then
            Return AlbumTemplate
        ElseIf TypeOf item Is PageSetupVM Then
            Return PageSetupTemplate
        ElseIf TypeOf item Is CamCaptureVM Then
            Return CamCaptureTemplate
        ElseIf TypeOf item Is PhotosVM Then
            ' PhotosVM maps to PhotoManagerTemplate, whose name does not follow the view-model's
            ' name.
            Return PhotoManagerTemplate
        ElseIf TypeOf item Is DuplicateTransformVM Then
            Return DuplicateTransformTemplate
        ElseIf TypeOf item Is AssetsLibraryVM Then
            Return AssetsLibraryTemplate
        ElseIf TypeOf item Is LivePrintVM Then
            Return LivePrintTemplate
        End If
        ' Any other item, including Nothing, falls through to the base implementation.
        Return MyBase.SelectTemplate(item, container)
    End Function
End Class
