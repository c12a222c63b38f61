' Keeps an editable list of keys and values for the single selected data row of the current
' drawing, and exposes a baked preview of the drawing built from those values. Change events are
' hooked in a chain. A drawing change hooks the drawing, the drawing's changes hook its data
' source, and the data source's changes hook its table. A SelectedRows change on the table
' rebuilds the list and re-raises BakedDrawing. Each item's Value change runs UpdateCommand, which
' re-raises BakedDrawing so the preview is baked again. Save writes the values, or their
' expression bindings, back into the row's columns, and the capture commands fill or clear photo
' slots.
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports System.Text.RegularExpressions
Imports BridaTor.Common
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Public Class LivePrintVM
    Inherits ToolVM

    ''' <summary>
    ''' Assigned to ContentId only by the constructor that takes a main view model.
    ''' </summary>
    Public Const ToolContentId As String = "LivePrintTool"

    ''' <summary>
    ''' The commands are excluded from XML serialization; only EditExpressionCommand is also
    ''' excluded from data-contract serialization.
    ''' </summary>
    <XmlIgnore> Public Property UpdateCommand As RelayCommand
    <XmlIgnore> Public Property PrintPreviewCommand As RelayCommand
    <XmlIgnore> Public Property SaveCommand As RelayCommand
    <XmlIgnore> Public Property CaptureCommand As RelayCommand(Of EditableKeyValue)
    <XmlIgnore> Public Property DeleteCaptureCommand As RelayCommand(Of EditableKeyValue)
    <XmlIgnore> <IgnoreDataMember> Public Property EditExpressionCommand As RelayCommand(Of EditableKeyValue)

    ''' <summary>
    ''' Starts as an empty list and becomes Nothing whenever the selection is not exactly one row;
    ''' the CanExecute checks of most commands and BakedDrawing depend on that Nothing.
    ''' </summary>
    Private _LiveData As New List(Of EditableKeyValue)

    ''' <summary>
    ''' Unlike the other constructor, this passes Nothing as the main view model and leaves
    ''' ContentId unset.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, "Live Print")

        UpdateCommand = New RelayCommand(AddressOf Update_Executed, Function() (LiveData IsNot Nothing))
        PrintPreviewCommand = New RelayCommand(AddressOf PrintPreview_Executed, Function() (LiveData IsNot Nothing))
        SaveCommand = New RelayCommand(AddressOf Save_Executed, Function() (LiveData IsNot Nothing))
        CaptureCommand = New RelayCommand(Of EditableKeyValue)(AddressOf Capture_Executed, Function() (LiveData IsNot Nothing))
        DeleteCaptureCommand = New RelayCommand(Of EditableKeyValue)(AddressOf DeleteCapture_Executed, Function() (LiveData IsNot Nothing))
        ' Always executable, whereas the other commands need LiveData to be non-Nothing.
        EditExpressionCommand = New RelayCommand(Of EditableKeyValue)(AddressOf EditExpressionBinding_Executed, Function(prop) True)
    End Sub

    Public Sub New(ByVal mainVM As MainWindowVM)
        MyBase.New(mainVM, "Live Print")
        UpdateCommand = New RelayCommand(AddressOf Update_Executed, Function() (LiveData IsNot Nothing))
        PrintPreviewCommand = New RelayCommand(AddressOf PrintPreview_Executed, Function() (LiveData IsNot Nothing))
        SaveCommand = New RelayCommand(AddressOf Save_Executed, Function() (LiveData IsNot Nothing))
        CaptureCommand = New RelayCommand(Of EditableKeyValue)(AddressOf Capture_Executed, Function() (LiveData IsNot Nothing))
        DeleteCaptureCommand = New RelayCommand(Of EditableKeyValue)(AddressOf DeleteCapture_Executed, Function() (LiveData IsNot Nothing))
        EditExpressionCommand = New RelayCommand(Of EditableKeyValue)(AddressOf EditExpressionBinding_Executed, Function(prop) True)

        ContentId = ToolContentId
    End Sub

    Protected Overrides Sub OnDrawingChanging()
        MyBase.OnDrawingChanging()

        ' The drawing that is left, its data source and its table stop driving this pane.
        If _Drawing IsNot Nothing Then
            RemoveHandler _Drawing.PropertyChanged, AddressOf Drawing_PropertyChanged
            If _Drawing.DataSource IsNot Nothing Then
                RemoveHandler _Drawing.DataSource.PropertyChanged, AddressOf DataSource_PropertyChanged
                If _Drawing.DataSource.Table IsNot Nothing Then RemoveHandler _Drawing.DataSource.Table.PropertyChanged, AddressOf DataTableSelect_PropertyChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the drawing itself is hooked here; the data source and table handlers are attached
    ''' later, when the drawing and then the data source raise PropertyChanged, so selection changes
    ''' reach this pane only after that chain has fired.
    ''' </summary>
    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)

        If value IsNot Nothing Then
            AddHandler value.PropertyChanged, AddressOf Drawing_PropertyChanged
        End If
    End Sub

    ' Each handler is removed before it is added, so a data source or table that raises many
    ' changes is hooked once.
    Private Sub Drawing_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If _Drawing?.DataSource IsNot Nothing Then
            RemoveHandler _Drawing.DataSource.PropertyChanged, AddressOf DataSource_PropertyChanged
            AddHandler _Drawing.DataSource.PropertyChanged, AddressOf DataSource_PropertyChanged
        End If
    End Sub

    Private Sub DataSource_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If _Drawing?.DataSource?.Table IsNot Nothing Then
            RemoveHandler _Drawing.DataSource.Table.PropertyChanged, AddressOf DataTableSelect_PropertyChanged
            AddHandler _Drawing.DataSource.Table.PropertyChanged, AddressOf DataTableSelect_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Only Value edits trigger a re-bake; changes to ValueType or DropDownValues are ignored.
    ''' </summary>
    Private Sub LiveDataChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Value" Then
            UpdateCommand.Execute(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the old items first so a discarded list can no longer trigger re-bakes. It then
    ''' adds one entry per column of the selected row with that row's value, followed by one entry
    ''' per template variable, with keys kept unique and the first occurrence winning.
    ''' </summary>
    Private Sub UpdateLiveData()

        If _LiveData IsNot Nothing Then
            For Each kv In _LiveData
                RemoveHandler kv.PropertyChanged, AddressOf LiveDataChangedHandler
            Next
        End If

        ' Zero or several selected rows set LiveData to Nothing, which disables the commands and
        ' makes BakedDrawing return Nothing.
        If Drawing?.DataSource?.Table?.SelectedRows IsNot Nothing AndAlso Drawing.DataSource.Table.SelectedRows.Count = 1 Then
            Dim row As DataRowSelect = Drawing.DataSource.Table.SelectedRows.First
            ' The count only sizes the list; entries are added below.
            _LiveData = New List(Of EditableKeyValue)(row.ItemArray.Count)
            If row IsNot Nothing Then
                For i As Integer = 0 To row.ItemArray.Length - 1
                    Dim columnName As String = row.Table.Columns(i).ColumnName

                    ' A repeated column name keeps only its first column's value.
                    If Not _LiveData.Any(Function(d) d.Key = columnName) Then
                        _LiveData.Add(New EditableKeyValue(columnName, row.ItemArray(i)))
                    End If
                Next
            End If

            ' get all variables
            Dim varsArr As String() = Drawing.FrontChildren.SelectMany(Function(dObj) dObj.GetVariables()).
                                            Concat(Drawing.BackChildren.SelectMany(Function(dObj) dObj.GetVariables())).
                                            Where(Function(v) v.StartsWith("sys:PHOTO") OrElse Not v.StartsWith("sys:")).ToArray()

            For i As Integer = 0 To varsArr.Length - 1
                Dim varName As String = varsArr(i)

                If Not _LiveData.Any(Function(d) d.Key = varName) Then
                    ' Matches a name, a colon and comma-separated word values, for example
                    ' "size:S,M,L" gives var "size" and values S, M, L. The match is not anchored,
                    ' so "sys:PHOTO(1)" also succeeds with var "sys" and value "PHOTO". A name
                    ' with no colon, such as "firstName", fails and becomes a text box below.
                    Dim m As Match = Regex.Match(varName, "(?<var>\w+):(?<val>\w+)(,(?<val>\w+))*")
                    Dim ekv As EditableKeyValue = Nothing

                    If m.Success Then
                        If Not varName.StartsWith("sys:PHOTO") Then
                            varName = m.Groups("var").Value
                        End If
                        Dim validValues As String() = m.Groups("val").Captures.Cast(Of Capture).Select(Function(c) c.Value).ToArray()

                        ' Non-photo keys are shortened to the part before the colon, and photo keys
                        ' lose their "sys:" prefix, so this repeats the duplicate check on the key
                        ' as stored. Two variables "size:S,M" and "size:L" yield one entry, and the
                        ' first one seen wins; so do two uses of "sys:PHOTO(1)".
                        If Not _LiveData.Any(Function(d) d.Key = varName.Replace("sys:", "")) Then
                            If varName.StartsWith("sys:PHOTO") Then
                                ' Photo keys are stored as, for example, "PHOTO(1)", the form from
                                ' which Capture_Executed and DeleteCapture_Executed parse the
                                ' index.
                                ekv = New EditableKeyValue(varName.Replace("sys:", ""), Nothing)

                                ' The value is resolved from the selected row's matched photos by
                                ' passing the placeholder form "[@sys:PHOTO(1)]".
                                Dim photoStr = Image.ReplacePhotoVariable("[@" & varName & "]", Drawing.MatchedPhotos?.GetPhotos(row), False)

                                ekv.ValueType = EditableValueType.Image
                                ekv.Value = photoStr
                            Else
                                ekv = New EditableKeyValue(varName, Nothing)

                                ' A single value selects the editor: "flag:bool" gives a check
                                ' box, "due:date" gives a date picker preset to today, and
                                ' "size:S" gives a one-item dropdown. Several values, as in
                                ' "size:S,M", always give a dropdown.
                                If validValues.Length = 1 Then
                                    If validValues(0) = "bool" Then
                                        ekv.ValueType = EditableValueType.CheckBox
                                    ElseIf validValues(0) = "date" Then
                                        ekv.ValueType = EditableValueType.DatePicker
                                        ekv.Value = DateTime.Today
                                    Else
                                        ekv.ValueType = EditableValueType.Dropdown
                                        ekv.DropDownValues = validValues
                                    End If
                                Else
                                    ekv.ValueType = EditableValueType.Dropdown
                                    ekv.DropDownValues = validValues
                                End If
                            End If
                        End If

                    ElseIf Not _LiveData.Any(Function(d) d.Key = varName) Then
                        ' A variable without the name:value form gets a text box with no initial
                        ' value.
                        ekv = New EditableKeyValue(varName, Nothing)
                        ekv.ValueType = EditableValueType.TextBox
                    End If

                    If ekv IsNot Nothing Then
                        _LiveData.Add(ekv)
                    End If
                End If

            Next
        Else
            _LiveData = Nothing
        End If

        If _LiveData IsNot Nothing Then
            ' Hooks the new items so that editing a value re-bakes the preview.
            For Each kv In _LiveData
                AddHandler kv.PropertyChanged, AddressOf LiveDataChangedHandler
            Next
        End If

        RaisePropertyChanged("LiveData")
    End Sub

    ''' <summary>
    ''' Only SelectedRows changes rebuild the list; other table property changes are ignored.
    ''' </summary>
    Private Sub DataTableSelect_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "SelectedRows" Then
            UpdateLiveData()
            RaisePropertyChanged("BakedDrawing")
        End If
    End Sub

    Public ReadOnly Property LiveData As List(Of EditableKeyValue)
        Get
            Return _LiveData
        End Get
    End Property

    ''' <summary>
    ''' Baked again on every read, so raising "BakedDrawing" is enough to refresh the preview.
    ''' ToDictionary relies on the unique keys that UpdateLiveData keeps.
    ''' </summary>
    Public ReadOnly Property BakedDrawing As ReadonlyDrawingVM
        Get
            If LiveData Is Nothing Then Return Nothing

            ' Uses the first selected row; a non-Nothing LiveData means exactly one row was
            ' selected when the list was last rebuilt.
            Dim dRow As DataRowSelect = Drawing?.DataSource?.Table?.SelectedRows?.FirstOrDefault
            If dRow Is Nothing Then Return Nothing

            Dim matchedPhotos As String() = _Drawing.MatchedPhotos.GetPhotos(dRow)
            Return DrawingBaker.Bake(_Drawing, LiveData.ToDictionary(Function(item) item.Key, AddressOf EditableKeyValueToString), matchedPhotos)
        End Get
    End Property

    ''' <summary>
    ''' If the parameter "item" has DateTime value then return toString in format MM/dd/yyyy instead of the Value.ToString()
    ''' </summary>
    ''' <param name="item">An editable key value from live data</param>
    ''' <returns>Returns string value</returns>
    Private Function EditableKeyValueToString(item As EditableKeyValue) As String
        If item.ValueType = EditableValueType.DatePicker AndAlso
            item.Value IsNot Nothing AndAlso TypeOf item.Value Is DateTime Then
            Return CDate(item.Value).ToString(General.DATE_FORMAT)
        Else
            ' An item with no value maps to Nothing rather than to an empty string.
            Return item.Value?.ToString()
        End If
    End Function

    ''' <summary>
    ''' Only raises the notification; readers of BakedDrawing then bake the drawing again.
    ''' </summary>
    Private Sub Update_Executed()
        If Drawing.DataSource.Table.SelectedRows.FirstOrDefault() IsNot Nothing AndAlso LiveData IsNot Nothing Then
            RaisePropertyChanged("BakedDrawing")
        End If
    End Sub

    Private Sub PrintPreview_Executed()
        If Drawing.DataSource.Table.SelectedRows.FirstOrDefault() IsNot Nothing AndAlso LiveData IsNot Nothing Then
            ' Sends the drawing to whatever listener handles PrintPreview messages through the
            ' MvvmLight messenger.
            Messenger.Default.Send(
                New ApplicationMessage(Of PrintMessageArgs)(ApplicationMessageType.PrintPreview,
                                                            New PrintMessageArgs With {.Drawing = Drawing, .DesignerVersion = True}))
        End If
    End Sub

    ''' <summary>
    ''' Only items whose key names a column of the row are written. An item with no value and no
    ''' binding throws at ToString and is counted as a failure.
    ''' </summary>
    Private Sub Save_Executed()
        Dim dRow As DataRowSelect = Drawing.DataSource.Table.SelectedRows.FirstOrDefault()
        If dRow IsNot Nothing AndAlso LiveData IsNot Nothing Then
            Dim failureCount As Integer = 0
            For Each kv In LiveData
                If dRow.Table.Columns.Contains(kv.Key) Then
                    Try
                        Dim formula As String
                        ' A stored expression binding for the key takes precedence over the value
                        ' typed into the pane.
                        If Drawing.LivePrintExpressionBindings.ContainsKey(kv.Key) Then
                            formula = Drawing.LivePrintExpressionBindings(kv.Key)
                        Else
                            formula = kv.Value.ToString()
                        End If

                        If formula.Contains("sys:PHOTO") Then
                            ' Wraps bare photo references so the photo replacement can find them,
                            ' for example "sys:PHOTO(2)" becomes "[@sys:PHOTO(2)]". The
                            ' lookarounds leave references that are already bracketed unchanged,
                            ' and "$1" refers to the index group, which is the only group.
                            formula = Regex.Replace(formula, "(?<!\[)sys:PHOTO\((?<index>\d+)\)(?!\])", "[@sys:PHOTO($1)]")
                            formula = Image.ReplacePhotoVariable(formula, Drawing.MatchedPhotos?.GetPhotos(dRow), True)
                        End If

                        ' The result is evaluated against the row's current values, so an
                        ' expression can refer to other columns of the same row.
                        formula = ExpressionEvaluator.EvaluateExpression(formula, dRow.ToDictionary())

                        If Drawing.DataSource.Table.Columns(kv.Key).DataType Is GetType(String) Then
                            dRow(kv.Key) = formula
                        Else
                            Dim dType As Type = Drawing.DataSource.Table.Columns(kv.Key).DataType
                            ' Every integer column type goes through Int64, and every
                            ' floating-point type goes through Decimal. A column of any other
                            ' non-string type is left unchanged.
                            If dType Is GetType(Boolean) Then
                                dRow(kv.Key) = Convert.ToBoolean(formula)
                            ElseIf dType Is GetType(Byte) OrElse dType Is GetType(Int16) OrElse dType Is GetType(UInt16) OrElse dType Is GetType(Int32) OrElse dType Is GetType(UInt32) OrElse dType Is GetType(Int64) OrElse dType Is GetType(UInt64) Then
                                dRow(kv.Key) = Convert.ToInt64(formula)
                            ElseIf dType Is GetType(Single) OrElse dType Is GetType(Double) OrElse dType Is GetType(Decimal) Then
                                dRow(kv.Key) = Convert.ToDecimal(formula)
                            ElseIf dType Is GetType(DateTime) OrElse dType Is GetType(Date) Then
                                dRow(kv.Key) = Convert.ToDateTime(formula)
                            End If
                        End If
                    Catch ex As Exception
                        failureCount += 1
                    End Try
                End If
            Next

            If failureCount > 0 Then
                ViewModelLocator.DlgService.ShowMessage($"{failureCount} values could not be updated in the data source. This could be due to data type mismatch or field length restrictions.", True)
            End If

        End If
    End Sub

    Private Sub Capture_Executed(kv As EditableKeyValue)
        ' Refuses to capture unless a camera capture service exists and is streaming.
        If ViewModelLocator.CamCaptureService Is Nothing OrElse Not ViewModelLocator.CamCaptureService.IsStreaming Then
            ViewModelLocator.DlgService.ShowMessage("Cam Capture is not connected. Please connect it to your camera first by opening CamCapture panel and clicking Connect button.", True)
            Return
        End If

        Dim dRow As DataRowSelect = Drawing.DataSource.Table.SelectedRows.FirstOrDefault()
        If dRow IsNot Nothing AndAlso LiveData IsNot Nothing Then
            ' Parses the one-based slot from the key, for example "PHOTO(3)" gives 3, which is
            ' passed to the capture command as the zero-based index 2 together with the row and
            ' the crop setting.
            Dim photoIndex As Integer = Integer.Parse(Regex.Match(kv.Key, "PHOTO\((?<index>\d+)\)").Groups(1).Value)

            ViewModelLocator.Main.CamCapture.CaptureCommand.Execute((dRow, photoIndex - 1, ViewModelLocator.Main.CamCapture.ShowCrop))
            If ViewModelLocator.Main.CamCapture.LastCapture IsNot Nothing Then
                kv.Value = ViewModelLocator.Main.CamCapture.LastCapture.Path
            End If
        Else
            ViewModelLocator.DlgService.ShowMessage("Please select a subject row in Data Preview pane.", True)
        End If
    End Sub

    ''' <summary>
    ''' Clears the photo slot matched to the selected row, then shows an empty photo for the item.
    ''' </summary>
    Private Sub DeleteCapture_Executed(kv As EditableKeyValue)
        Dim dRow As DataRowSelect = Drawing.DataSource.Table.SelectedRows.FirstOrDefault()
        If dRow IsNot Nothing Then
            Dim photos = Drawing.MatchedPhotos(dRow)
            Dim photoIndex As Integer = Integer.Parse(Regex.Match(kv.Key, "PHOTO\((?<index>\d+)\)").Groups(1).Value)

            ' For example "PHOTO(2)" needs at least two matched photos and clears element 1; if
            ' the list is shorter, only the item's value is reset.
            If photos IsNot Nothing AndAlso photos.Count >= photoIndex Then
                photos(photoIndex - 1) = Nothing
            End If
            kv.Value = New PhotoItem(Nothing)
        Else
            ViewModelLocator.DlgService.ShowMessage("Please select a subject row in Data Preview pane.", True)
        End If
    End Sub

    ''' <summary>
    ''' Loads the current binding for the key into the editor. A Nothing result leaves the bindings
    ''' unchanged, a blank or whitespace result removes the binding, and any other text replaces it.
    ''' The notification is raised in every case.
    ''' </summary>
    Private Sub EditExpressionBinding_Executed(prop As EditableKeyValue)
        Dim value As String = ""
        Drawing.LivePrintExpressionBindings.TryGetValue(prop.Key, value)

        Dim expression As String = ViewModelLocator.DlgService.ShowExpressionBindingEditor(prop.Key, value)
        If expression IsNot Nothing Then
            If expression.Trim() = "" Then
                If Drawing.LivePrintExpressionBindings.ContainsKey(prop.Key) Then
                    Drawing.LivePrintExpressionBindings.Remove(prop.Key)
                End If
            Else
                Drawing.LivePrintExpressionBindings(prop.Key) = expression
            End If
        End If
        Drawing.RaisePropertyChanged("LivePrintExpressionBindings")
    End Sub
End Class

''' <summary>
''' An observable item for one live value. Each setter goes through ObservableObject.Set, which
''' raises PropertyChanged only when the new value differs from the stored one.
''' </summary>
Public Class EditableKeyValue
    Inherits GalaSoft.MvvmLight.ObservableObject

    Private _key As String
    Private _value As Object
    Private _valueType As EditableValueType
    Private _DropDownValues As String()

    ''' <summary>
    ''' Assigns through the properties, so notifications are raised, but no handler can be attached
    ''' yet at this point.
    ''' </summary>
    Public Sub New(ByVal k As String, ByVal v As Object)
        Key = k
        Value = v
    End Sub

    Public Property Key() As String
        Get
            Return Me._key
        End Get

        Set(ByVal value As String)
            [Set](Of String)(_key, value, propertyName:="Key")
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return Me._value
        End Get

        Set(ByVal value As Object)
            [Set](Of Object)(_value, value, "Value")
        End Set
    End Property
    Public Property ValueType() As EditableValueType
        Get
            Return Me._valueType
        End Get

        Set(ByVal value As EditableValueType)
            [Set](Of EditableValueType)(_valueType, value, "ValueType")
        End Set
    End Property

    ''' <summary>
    ''' Set by UpdateLiveData only for dropdown items; other items leave it Nothing.
    ''' </summary>
    Public Property DropDownValues() As String()
        Get
            Return Me._DropDownValues
        End Get

        Set(ByVal value As String())
            [Set](Of String())(_DropDownValues, value, "DropDownValues")
        End Set
    End Property

End Class
