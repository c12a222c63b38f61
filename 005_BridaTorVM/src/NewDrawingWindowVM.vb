' Backs the window that edits drawing-type templates, using the typed DataTable's own change
' tracking as the unsaved-changes state. Rows loaded at start are accepted, so they count as
' unchanged. Adding, editing or deleting a row leaves pending changes, which is what enables
' SaveCommand. Saving always writes to SAMPLE_TEMPLATES_PATH, so the copy in the program folder is
' only ever read. The selection is a DataRowView from DefaultView and is looked up again whenever
' the selected row changes.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports System.ComponentModel
Imports DynamicExpresso

''' <summary>
''' Keeps the editable list of card templates. The list is loaded from SAMPLE_TEMPLATES_PATH, or
''' else from SampleTemplates.csv in the program's folder. If neither file exists, the list starts
''' empty.
''' </summary>
Public Class NewDrawingWindowVM
    Inherits ViewModelBase
    Private _Templates As New dsTemplates.TemplateDataTable
    Public Sub New()
        Dim shippedTemplates As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleTemplates.csv")
        If IO.File.Exists(General.SAMPLE_TEMPLATES_PATH) Then
            _Templates.LoadCSV(General.SAMPLE_TEMPLATES_PATH)
            _Templates.AcceptChanges()
        ElseIf IO.File.Exists(shippedTemplates) Then
            _Templates.LoadCSV(shippedTemplates)
            _Templates.AcceptChanges()
        End If
        ' Selects the first row in DefaultView order; an empty table leaves the selection Nothing.
        If _Templates.Count > 0 Then SelectedTemplate = _Templates.DefaultView(0)
        ' Hooked after loading and AcceptChanges, so loading the file triggers no selection
        ' refresh.
        AddHandler _Templates.TemplateRowChanged, AddressOf Templates_TemplateRowChanged
    End Sub
    Public Property Templates As dsTemplates.TemplateDataTable
        Get
            Return Me._Templates
        End Get
        Set(value As dsTemplates.TemplateDataTable)
            If Not value Is Me._Templates Then
                Me._Templates = value
                Me.RaisePropertyChanged("Templates")
            End If
        End Set
    End Property

    Private _SelectedTemplate As DataRowView
    Public Property SelectedTemplate As DataRowView
        Get
            Return Me._SelectedTemplate
        End Get
        Set(value As DataRowView)
            If Not value Is Me._SelectedTemplate Then
                Me._SelectedTemplate = value
                Me.RaisePropertyChanged("SelectedTemplate")
                DeleteDrawingTypeCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property DefaultTemplate As dsTemplates.TemplateRow
        Get
            ' The first template whose Name is "ID-1", or Nothing when none matches.
            If Not _Templates Is Nothing Then Return _Templates.FirstOrDefault(Function(t As dsTemplates.TemplateRow) t.Name = "ID-1")
            Return Nothing
        End Get
    End Property

    Public Property AddDrawingTypeCommand As New RelayCommand(AddressOf AddDrawingType_Executed, Function() True)
    ''' <summary>
    ''' Delete is enabled only for a selected row whose System column is False, so rows flagged
    ''' System cannot be removed here.
    ''' </summary>
    Public Property DeleteDrawingTypeCommand As New RelayCommand(AddressOf DeleteDrawingType_Executed, Function() If(Not Me._SelectedTemplate Is Nothing AndAlso CType(Me._SelectedTemplate.Row, dsTemplates.TemplateRow).System = False, True, False))
    ''' <summary>
    ''' GetChanges returns Nothing while no row is added, modified or deleted, which keeps Save
    ''' disabled until something changes.
    ''' </summary>
    Public Property SaveCommand As New RelayCommand(AddressOf Save_Executed, Function() If(Me._Templates.GetChanges IsNot Nothing, True, False))


    Private Sub Save_Executed()
        _Templates.SaveAsCSV(General.SAMPLE_TEMPLATES_PATH)
        ' Removes deleted rows for good and marks all rows unchanged, so GetChanges becomes
        ' Nothing and Save disables. The RowChanged events this raises carry Commit, which the
        ' handler skips.
        _Templates.AcceptChanges()
        SaveCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub AddDrawingType_Executed()
        Dim sName As String = ViewModelLocator.DlgService.PromptInput("Enter drawing type name:", "New Drawing Type")
        ' A cancelled prompt that returns Nothing also stops here, since VB compares Nothing as
        ' equal to an empty string.
        If sName <> "" Then
            Dim t As dsTemplates.TemplateRow = Me._Templates.AddTemplateRow(sName, 0.5, 0.5, 1.0, 1.0, 3.75, 3.0,
                                                                            3, 2, False, 8.5, 11, "")
            ' The new row's own view in DefaultView, wherever a sort puts it and whatever deleted
            ' rows the table still holds.
            Me.SelectedTemplate = Me._Templates.DefaultView.Cast(Of DataRowView)().FirstOrDefault(Function(v) v.Row Is t)
            Me.RaisePropertyChanged("Templates")
            SaveCommand.RaiseCanExecuteChanged()
        End If
    End Sub

    Private Sub DeleteDrawingType_Executed()
        If Not Me._SelectedTemplate Is Nothing Then
            If ViewModelLocator.DlgService.AskBooleanQuestion("Delete selected drawing type?") Then
                ' Marks the row Deleted, or removes it at once if it was added since the last
                ' save, so the change stays pending until Save.
                Me._SelectedTemplate.Delete()
                Me.RaisePropertyChanged("Templates")
                DeleteDrawingTypeCommand.RaiseCanExecuteChanged()
                SaveCommand.RaiseCanExecuteChanged()
            End If
        End If
    End Sub

    Private Sub Templates_TemplateRowChanged(sender As Object, e As dsTemplates.TemplateRowChangeEvent)
        ' Commit actions come from AcceptChanges and are skipped. Any other change to the selected
        ' row clears the selection and looks the row up again in DefaultView, so bindings refresh
        ' even after a sort has moved it. If the row is no longer in the view, the selection stays
        ' Nothing.
        If e.Action <> DataRowAction.Commit AndAlso Me._SelectedTemplate IsNot Nothing Then
            If e.Row Is Me._SelectedTemplate.Row Then
                Me.SelectedTemplate = Nothing
                Me.RaisePropertyChanged("SelectedTemplate")
                Me.SelectedTemplate = Me._Templates.DefaultView.Cast(Of DataRowView)().FirstOrDefault(Function(v) v.Row Is e.Row)
                Me.RaisePropertyChanged("SelectedTemplate")
                SaveCommand.RaiseCanExecuteChanged()
            End If
        End If
    End Sub

End Class
