' Holds a drawing's size and its front and back lists of drawing objects, notifying bound views
' when Size changes, along with the Center derived from it.
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Xml.Serialization
Imports BridaTor.Common

Public Class ReadonlyDrawingVM
    Inherits GalaSoft.MvvmLight.ObservableObject

    Private _Size As New SizeClass(400, 400)
    Property Size As SizeClass
        Get
            Return _Size
        End Get
        Set(value As SizeClass)
            ' Compares references, so assigning a new but equal SizeClass still raises both
            ' notifications.
            If _Size IsNot value Then
                _Size = value
                RaisePropertyChanged("Size")
                RaisePropertyChanged("Center")
            End If
        End Set
    End Property

    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property Center As Point
        Get
            ' Half of each dimension, so the default 400 by 400 gives (200, 200).
            Return New Point(_Size.Width / 2, _Size.Height / 2)
        End Get
    End Property

    Public Sub New()
        Me.FrontChildren = New List(Of DrawingObject)
        Me.BackChildren = New List(Of DrawingObject)
    End Sub

    Public Property FrontChildren As List(Of DrawingObject)


    Public Property BackChildren As List(Of DrawingObject)
End Class
