Imports System.ComponentModel

''' <summary>
''' The data source pane: it edits the data source of the active drawing.
''' </summary>
Public Class DataSourceSelectorVM
    Inherits ToolVM

    Public Const ToolContentId As String = "DataSourceTool"

    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Data Source")
        ContentId = ToolContentId
    End Sub

    ''' <summary>
    ''' The active drawing's data source, or Nothing without a drawing.
    ''' </summary>
    Public ReadOnly Property DataSource As DataSource
        Get
            Return _Drawing?.DataSource
        End Get
    End Property

    Protected Overrides Sub OnDrawingChanging()
        MyBase.OnDrawingChanging()
        If _Drawing IsNot Nothing Then RemoveHandler _Drawing.PropertyChanged, AddressOf Drawing_PropertyChanged
    End Sub

    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        If _Drawing IsNot Nothing Then AddHandler _Drawing.PropertyChanged, AddressOf Drawing_PropertyChanged
        RaisePropertyChanged("DataSource")
    End Sub

    Private Sub Drawing_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "DataSource" Then RaisePropertyChanged("DataSource")
    End Sub
End Class
