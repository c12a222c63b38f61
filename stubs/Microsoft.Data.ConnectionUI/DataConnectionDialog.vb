' Stand-in for Microsoft.Data.ConnectionUI: a plain dialog in which the user picks a data source
' and its provider and types the connection string, which it hands back to the caller.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.Data.ConnectionUI

    ''' <summary>A data provider, named by its ADO.NET invariant name.</summary>
    Public Class DataProvider

        Private Sub New(name As String, displayName As String)
            Me.Name = name
            Me.DisplayName = displayName
        End Sub

        ''' <summary>The invariant name that DbProviderFactories knows the provider by.</summary>
        Public ReadOnly Property Name As String
        Friend ReadOnly Property DisplayName As String

        Public Shared ReadOnly Property SqlDataProvider As New DataProvider("System.Data.SqlClient", ".NET Framework Data Provider for SQL Server")
        Public Shared ReadOnly Property OracleDataProvider As New DataProvider("System.Data.OracleClient", ".NET Framework Data Provider for Oracle")
        Public Shared ReadOnly Property OdbcDataProvider As New DataProvider("System.Data.Odbc", ".NET Framework Data Provider for ODBC")
        Friend Shared ReadOnly Property OleDbDataProvider As New DataProvider("System.Data.OleDb", ".NET Framework Data Provider for OLE DB")

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

    ''' <summary>A kind of data source and the providers that can reach it.</summary>
    Public Class DataSource

        Private Sub New(displayName As String, ParamArray providers As DataProvider())
            Me.DisplayName = displayName
            Me.Providers = providers
        End Sub

        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Providers As DataProvider()

        Public Shared ReadOnly Property SqlDataSource As New DataSource("Microsoft SQL Server", DataProvider.SqlDataProvider, DataProvider.OleDbDataProvider, DataProvider.OdbcDataProvider)
        Public Shared ReadOnly Property AccessDataSource As New DataSource("Microsoft Access Database File", DataProvider.OleDbDataProvider)
        Public Shared ReadOnly Property OracleDataSource As New DataSource("Oracle Database", DataProvider.OracleDataProvider, DataProvider.OleDbDataProvider)
        Public Shared ReadOnly Property OdbcDataSource As New DataSource("ODBC Data Source", DataProvider.OdbcDataProvider)

        ''' <summary>Offers the standard data sources in the dialog.</summary>
        Public Shared Sub AddStandardDataSources(dialog As DataConnectionDialog)
            For Each l_Source In {SqlDataSource, AccessDataSource, OracleDataSource, OdbcDataSource}
                If Not dialog.DataSources.Contains(l_Source) Then dialog.DataSources.Add(l_Source)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

    ''' <summary>
    ''' Holds the choice of data source, provider and connection string. Show opens the dialog with the
    ''' current choice and, on OK, keeps what the user entered.
    ''' </summary>
    Public Class DataConnectionDialog
        Implements IDisposable

        Friend ReadOnly Property DataSources As New Collection(Of DataSource)
        Public Property SelectedDataSource As DataSource
        Public Property SelectedDataProvider As DataProvider
        Public Property ConnectionString As String = ""

        Public Shared Function Show(dialog As DataConnectionDialog) As DialogResult
            Using l_Form As New Form With {
                .Text = "Connection Properties",
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .StartPosition = FormStartPosition.CenterParent,
                .MinimizeBox = False,
                .MaximizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(460, 230)
            }
                Dim l_SourceLabel As New Label With {.Text = "Data source:", .Location = New Point(12, 15), .AutoSize = True}
                Dim l_Sources As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 12), .Width = 318}
                Dim l_ProviderLabel As New Label With {.Text = "Data provider:", .Location = New Point(12, 48), .AutoSize = True}
                Dim l_Providers As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 45), .Width = 318}
                Dim l_TextLabel As New Label With {.Text = "Connection string:", .Location = New Point(12, 81), .AutoSize = True}
                Dim l_Text As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(130, 78), .Size = New Size(318, 100), .Text = dialog.ConnectionString}
                Dim l_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(292, 192), .Width = 75}
                Dim l_Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(373, 192), .Width = 75}

                ' The providers offered follow the data source; the selected provider is kept when
                ' the new source offers it.
                AddHandler l_Sources.SelectedIndexChanged,
                    Sub()
                        Dim l_Previous = TryCast(l_Providers.SelectedItem, DataProvider)
                        l_Providers.Items.Clear()
                        Dim l_Source = TryCast(l_Sources.SelectedItem, DataSource)
                        If l_Source Is Nothing Then Exit Sub
                        For Each l_Provider In l_Source.Providers
                            l_Providers.Items.Add(l_Provider)
                        Next
                        If l_Previous IsNot Nothing AndAlso l_Providers.Items.Contains(l_Previous) Then
                            l_Providers.SelectedItem = l_Previous
                        ElseIf l_Providers.Items.Count > 0 Then
                            l_Providers.SelectedIndex = 0
                        End If
                    End Sub

                For Each l_Source In dialog.DataSources
                    l_Sources.Items.Add(l_Source)
                Next
                If dialog.SelectedDataSource IsNot Nothing AndAlso Not l_Sources.Items.Contains(dialog.SelectedDataSource) Then l_Sources.Items.Add(dialog.SelectedDataSource)
                If dialog.SelectedDataProvider IsNot Nothing Then l_Providers.Items.Add(dialog.SelectedDataProvider)
                l_Providers.SelectedItem = dialog.SelectedDataProvider
                If dialog.SelectedDataSource IsNot Nothing Then
                    l_Sources.SelectedItem = dialog.SelectedDataSource
                ElseIf l_Sources.Items.Count > 0 Then
                    l_Sources.SelectedIndex = 0
                End If

                l_Form.Controls.AddRange(New Control() {l_SourceLabel, l_Sources, l_ProviderLabel, l_Providers, l_TextLabel, l_Text, l_OK, l_Cancel})
                l_Form.AcceptButton = l_OK
                l_Form.CancelButton = l_Cancel

                Dim l_Result = l_Form.ShowDialog()
                If l_Result = DialogResult.OK Then
                    dialog.SelectedDataSource = TryCast(l_Sources.SelectedItem, DataSource)
                    dialog.SelectedDataProvider = TryCast(l_Providers.SelectedItem, DataProvider)
                    dialog.ConnectionString = l_Text.Text.Trim()
                End If
                Return l_Result
            End Using
        End Function

        ''' <summary>
        ''' This stub's Dispose does nothing. The library's DataConnectionDialog is a Windows Forms
        ''' form, and disposing it releases that form; here Show builds its own form and disposes it
        ''' before returning.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
