Imports System.Collections.Generic
Imports System.Windows

Partial Public Class VariablesWindow
	''' <summary>
	''' Nothing when no item is chosen. Read it after ShowDialog returns True.
	''' </summary>
	Public ReadOnly Property SelectedVariable() As String
		Get
			Return CStr(cboVariables.SelectedItem)
		End Get
	End Property

    ''' <summary>
    ''' The caller's list becomes the ItemsSource directly.
    ''' </summary>
    Public Sub New(ByVal pVariables As List(Of String))

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		cboVariables.ItemsSource = pVariables

	End Sub

	Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		DialogResult = True
	End Sub

	Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		DialogResult = False
	End Sub
End Class
