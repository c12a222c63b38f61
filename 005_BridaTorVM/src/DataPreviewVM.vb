Imports System.ComponentModel
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common

''' <summary>
''' The data preview pane: the rows of the active drawing's data source. It sends
''' DataSourceChanged whenever the rows to show are replaced, so the grid rebuilds its columns.
''' </summary>
Public Class DataPreviewVM
    Inherits ToolVM

    Public Const ToolContentId As String = "DataPreviewTool"

    Private _DataSource As DataSource

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Data Preview")
        ContentId = ToolContentId
    End Sub

    ''' <summary>
    ''' True while the data source fetches rows in the background.
    ''' </summary>
    Public ReadOnly Property IsLoadingData As Boolean
        Get
            Return _DataSource IsNot Nothing AndAlso _DataSource.IsQueryExecuting
        End Get
    End Property

    Protected Overrides Sub OnDrawingChanging()
        MyBase.OnDrawingChanging()
        If _Drawing IsNot Nothing Then RemoveHandler _Drawing.PropertyChanged, AddressOf Drawing_PropertyChanged
    End Sub

    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        If _Drawing IsNot Nothing Then AddHandler _Drawing.PropertyChanged, AddressOf Drawing_PropertyChanged
        AttachDataSource()
    End Sub

    Private Sub Drawing_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "DataSource" Then AttachDataSource()
    End Sub

    Private Sub AttachDataSource()
        If _DataSource IsNot Nothing Then RemoveHandler _DataSource.PropertyChanged, AddressOf DataSource_PropertyChanged
        _DataSource = _Drawing?.DataSource
        If _DataSource IsNot Nothing Then AddHandler _DataSource.PropertyChanged, AddressOf DataSource_PropertyChanged
        RaisePropertyChanged("IsLoadingData")
        Messenger.Default.Send(ApplicationMessageType.DataSourceChanged)
    End Sub

    Private Sub DataSource_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsQueryExecuting" Then
            RaisePropertyChanged("IsLoadingData")
        ElseIf e.PropertyName = "Table" Then
            Messenger.Default.Send(ApplicationMessageType.DataSourceChanged)
        End If
    End Sub
End Class
