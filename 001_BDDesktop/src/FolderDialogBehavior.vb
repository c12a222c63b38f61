' Lets a button open a folder browser and write the chosen path into a property of the button's
' data context. OnAttached and OnDetaching add and remove the click handler, and SetterName names
' the target property.
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Interactivity


Public Class FolderDialogBehavior
    Inherits Behavior(Of Button)

    Private _SetterName As String

    Public Property SetterName As String
        Get
            Return _SetterName
        End Get
        Set(value As String)
            _SetterName = value
        End Set
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler AssociatedObject.Click, AddressOf OnClick
    End Sub

    Protected Overrides Sub OnDetaching()
        RemoveHandler AssociatedObject.Click, AddressOf OnClick
    End Sub

    Private Sub OnClick(sender As Object, e As RoutedEventArgs)
        Using dialog As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
            ' A cancelled dialog leaves the data context untouched.
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            If AssociatedObject.DataContext Is Nothing Then Exit Sub

            Dim collection As Reflection.PropertyInfo() = AssociatedObject.DataContext.GetType().GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

            ' Only public instance properties that are both readable and writable qualify; First
            ' throws if none matches SetterName exactly, case included.
            Dim prop As Reflection.PropertyInfo = collection.Where(Function(p) p.CanRead AndAlso p.CanWrite).First(Function(p) p.Name.Equals(SetterName))

            prop.SetValue(AssociatedObject.DataContext, dialog.SelectedPath)
        End Using

    End Sub
End Class
