' Picks the data template for each entry in an asset list. Asset items flagged as folders get the
' folder template, all other asset items get the file template, and any other item, including
' Nothing, goes to the base selector. Both templates are settable properties that raise change
' notifications, so bindings on them see new values.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class AssetItemTemplateSelector
    Inherits DataTemplateSelector
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _FolderDataTemplate As DataTemplate
    Private _FileDataTemplate As DataTemplate
    Public Property FolderDataTemplate As DataTemplate
        Get
            Return Me._FolderDataTemplate
        End Get
        Set(value As DataTemplate)
            Me._FolderDataTemplate = value

            ' The event is raised on every assignment, even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FolderDataTemplate"))
        End Set
    End Property
    Public Property FileDataTemplate As DataTemplate
        Get
            Return Me._FileDataTemplate
        End Get
        Set(value As DataTemplate)
            Me._FileDataTemplate = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileDataTemplate"))
        End Set
    End Property

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate

        If item IsNot Nothing AndAlso TypeOf item Is BridaTor.VM.AssetItem Then

            Dim AI As BridaTor.VM.AssetItem = CType(item, BridaTor.VM.AssetItem)
            If AI.IsFolder Then
                ' Returns Nothing until a folder template has been assigned.
                Return Me.FolderDataTemplate
            Else
                Return Me.FileDataTemplate
            End If

        Else
            Return MyBase.SelectTemplate(item, container)
        End If

    End Function

End Class
