Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common

''' <summary>
''' A tool pane that works on the active drawing. It follows the ActiveDrawingChanged message
''' that the main window view model sends.
''' </summary>
Public Class ToolVM
    Inherits PaneVM

    Protected _MainVM As MainWindowVM
    Protected _Drawing As DrawingVM

    Public Sub New(mainVM As MainWindowVM, title As String)
        _MainVM = mainVM
        Me.Title = title
        Messenger.Default.Register(Of ApplicationMessage(Of DrawingVM))(Me, Sub(msg)
                                                                                If msg.Message = ApplicationMessageType.ActiveDrawingChanged Then Drawing = msg.Content
                                                                            End Sub)
        ' Panes that show lengths in the chosen unit read them again through OnUnitChanged.
        If mainVM IsNot Nothing Then AddHandler mainVM.PropertyChanged, Sub(s As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                                          If e.PropertyName = "Unit" Then OnUnitChanged()
                                                                      End Sub
    End Sub

    Public Property Drawing As DrawingVM
        Get
            Return _Drawing
        End Get
        Set(value As DrawingVM)
            If _Drawing IsNot value Then
                OnDrawingChanging()
                _Drawing = value
                OnDrawingChanged(value)
                RaisePropertyChanged("Drawing")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs while Drawing still holds the old drawing.
    ''' </summary>
    Protected Overridable Sub OnDrawingChanging()
    End Sub

    ''' <summary>
    ''' Runs once Drawing holds the new drawing.
    ''' </summary>
    Protected Overridable Sub OnDrawingChanged(value As DrawingVM)
    End Sub

    ''' <summary>
    ''' Runs after the main window's Unit has changed.
    ''' </summary>
    Protected Overridable Sub OnUnitChanged()
    End Sub
End Class
