Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common

''' <summary>
''' A message that carries only its type: Content is the ApplicationMessageType.
''' </summary>
Public Class ApplicationMessage
    Inherits MessageBase

    Public ReadOnly Property Content As ApplicationMessageType

    Public Sub New(type As ApplicationMessageType)
        Content = type
    End Sub

    Public Sub New(type As ApplicationMessageType, sender As Object)
        MyBase.New(sender)
        Content = type
    End Sub
End Class

''' <summary>
''' A message of a type with a payload: Message is the ApplicationMessageType, Content the payload.
''' </summary>
Public Class ApplicationMessage(Of T)
    Inherits MessageBase

    Public ReadOnly Property Message As ApplicationMessageType
    Public ReadOnly Property Content As T

    Public Sub New(type As ApplicationMessageType, content As T)
        Message = type
        Me.Content = content
    End Sub

    Public Sub New(type As ApplicationMessageType, sender As Object, content As T)
        MyBase.New(sender)
        Message = type
        Me.Content = content
    End Sub
End Class

''' <summary>
''' A message that hands the receiver a callback: the receiver calls Execute with its answer.
''' </summary>
Public Class ApplicationMessageAction(Of T)
    Inherits MessageBase

    Private ReadOnly _Callback As Action(Of T)

    Public ReadOnly Property Message As ApplicationMessageType

    Public Sub New(type As ApplicationMessageType, callback As Action(Of T))
        Message = type
        _Callback = callback
    End Sub

    Public Sub Execute(value As T)
        If _Callback IsNot Nothing Then _Callback(value)
    End Sub
End Class
