Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports BridaTor.Common

''' <summary>
''' The dialogs that the view models ask for through IDialogService: file dialogs filtered by
''' FileFilterType, messages, yes/no and yes/no/cancel questions, a text prompt, the expression
''' binding editor and an image preview. Each dialog is owned by the active window.
''' </summary>
Public Class DialogService
    Implements IDialogService

    ''' <summary>
    ''' This is the product name from the executing assembly's AssemblyProduct attribute, or Nothing
    ''' when the attribute is absent. It is also the caption of every message box shown here.
    ''' </summary>
    Public ReadOnly Property ProductName As String Implements IDialogService.ProductName
        Get
            Return GetAssemblyAttribute(Of Reflection.AssemblyProductAttribute)()?.Product
        End Get
    End Property

    Public ReadOnly Property CompanyName As String Implements IDialogService.CompanyName
        Get
            Return GetAssemblyAttribute(Of Reflection.AssemblyCompanyAttribute)()?.Company
        End Get
    End Property

    ''' <summary>
    ''' Attribute.GetCustomAttribute returns Nothing when the assembly lacks the attribute, which is
    ''' why the properties above use ?. on the result.
    ''' </summary>
    Private Shared Function GetAssemblyAttribute(Of T As Attribute)() As T
        Return CType(Attribute.GetCustomAttribute(Reflection.Assembly.GetExecutingAssembly(), GetType(T)), T)
    End Function

    ''' <summary>
    ''' The filter string of a FileFilterType, in the form the file dialogs read.
    ''' </summary>
    Private Shared Function GetFilter(filter As FileFilterType) As String
        ' A filter is a series of "description|patterns" pairs joined by "|". Each named filter
        ' ends with this all-files pair, so the user can still pick any file.
        Const ALL_FILES As String = "All files (*.*)|*.*"
        Select Case filter
            Case FileFilterType.Layout
                Return "Layout files (*.Layout.xml)|*.Layout.xml|" & ALL_FILES
            Case FileFilterType.License
                Return "License files (*.lic)|*.lic|" & ALL_FILES
            ' Grouped Case values share one filter. For example, Badge_and_All and Drawing both
            ' list *.badge, *.bdz and *.xml.
            Case FileFilterType.Badge_and_All, FileFilterType.Drawing
                Return "Drawing files (*.badge;*.bdz;*.xml)|*.badge;*.bdz;*.xml|" & ALL_FILES
            Case FileFilterType.Images_and_All, FileFilterType.AllSupportedPictures, FileFilterType.Image
                ' PNG comes first, so a saved image without an extension gets ".png".
                Return "Pictures (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif|" & ALL_FILES
            Case FileFilterType.PNG
                Return "PNG images (*.png)|*.png|" & ALL_FILES
            Case FileFilterType.Sqlite_and_All, FileFilterType.SQLiteDB
                Return "SQLite databases (*.db;*.sqlite;*.db3)|*.db;*.sqlite;*.db3|" & ALL_FILES
            Case FileFilterType.FlatDataFile_and_All, FileFilterType.CommaSeparatedData
                Return "Data files (*.csv;*.txt;*.tab)|*.csv;*.txt;*.tab|" & ALL_FILES
            ' Any FileFilterType not listed above offers only all files.
            Case Else
                Return ALL_FILES
        End Select
    End Function

    ''' <summary>
    ''' This is used by the file dialogs, the message boxes and the modal windows below.
    ''' </summary>
    Private Shared ReadOnly Property OwnerWindow As Window
        Get
            ' Off the UI thread (a worker reporting an error) the dialog has no owner.
            If Application.Current Is Nothing OrElse Not Application.Current.Dispatcher.CheckAccess() Then Return Nothing
            ' The active window is preferred. When none is active, the main window is used, and
            ' that may be Nothing.
            Return If(Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive), Application.Current.MainWindow)
        End Get
    End Property

    Private Shared Function ShowFileDialog(dlg As FileDialog, filter As FileFilterType, initDir As String, title As String) As Boolean
        dlg.Filter = GetFilter(filter)
        If Not String.IsNullOrEmpty(initDir) Then dlg.InitialDirectory = initDir
        If Not String.IsNullOrEmpty(title) Then dlg.Title = title
        Dim owner = OwnerWindow
        ' ShowDialog returns Boolean?, so = True turns both False and Nothing into False. With an
        ' owner, the dialog stays above that window.
        Return If(owner Is Nothing, dlg.ShowDialog(), dlg.ShowDialog(owner)) = True
    End Function

    Public Function ShowSave(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "", Optional fileName As String = "") As String Implements IDialogService.ShowSave
        ' fileName seeds the name box. OverwritePrompt makes the dialog ask before an existing
        ' file is chosen.
        Dim dlg As New SaveFileDialog With {.FileName = fileName, .OverwritePrompt = True}
        ' A cancelled dialog returns an empty string, not Nothing.
        Return If(ShowFileDialog(dlg, filter, initDir, title), dlg.FileName, "")
    End Function

    Public Function ShowOpen(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String Implements IDialogService.ShowOpen
        ' CheckFileExists keeps the dialog open until an existing file is named.
        Dim dlg As New OpenFileDialog With {.CheckFileExists = True}
        Return If(ShowFileDialog(dlg, filter, initDir, title), dlg.FileName, "")
    End Function

    Public Function ShowOpenMulti(filter As FileFilterType, Optional initDir As String = "", Optional title As String = "") As String() Implements IDialogService.ShowOpenMulti
        Dim dlg As New OpenFileDialog With {.CheckFileExists = True, .Multiselect = True}
        ' A cancelled dialog returns an empty array, so callers can loop over the result without a
        ' null check.
        Return If(ShowFileDialog(dlg, filter, initDir, title), dlg.FileNames, New String() {})
    End Function

    ''' <summary>
    ''' Without an owner, the overload that takes no window is used.
    ''' </summary>
    Private Function ShowMessageBox(msg As String, buttons As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
        Dim owner = OwnerWindow
        If owner Is Nothing Then Return MessageBox.Show(msg, ProductName, buttons, icon)
        Return MessageBox.Show(owner, msg, ProductName, buttons, icon)
    End Function

    Public Sub ShowMessage(msg As String, Optional isError As Boolean = True) Implements IDialogService.ShowMessage
        ' isError defaults to True. Passing False shows the information icon instead.
        ShowMessageBox(msg, MessageBoxButton.OK, If(isError, MessageBoxImage.Error, MessageBoxImage.Information))
    End Sub

    Public Function AskBooleanQuestion(msg As String) As Boolean Implements IDialogService.AskBooleanQuestion
        ' Any result other than Yes counts as False.
        Return ShowMessageBox(msg, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

    ''' <summary>
    ''' Yes gives True, No gives False and Cancel gives Nothing.
    ''' </summary>
    Public Function AskTernaryQuestion(msg As String) As Boolean? Implements IDialogService.AskTernaryQuestion
        ' Case Else covers Cancel and any other result, all of which give Nothing.
        Select Case ShowMessageBox(msg, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Case MessageBoxResult.Yes
                Return True
            Case MessageBoxResult.No
                Return False
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' A modal window with the prompt, a text box and OK/Cancel around the given editor. OK
    ''' returns True.
    ''' </summary>
    Private Shared Function ShowInputWindow(title As String, prompt As String, editor As TextBox, width As Double, height As Double) As Boolean
        ' Owner can be Nothing when this is called off the UI thread.
        Dim win As New Window With {.Title = title, .Width = width, .Height = height, .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                    .ShowInTaskbar = False, .ResizeMode = ResizeMode.CanResizeWithGrip, .Owner = OwnerWindow}
        Dim root As New DockPanel With {.Margin = New Thickness(8)}
        Dim lbl As New TextBlock With {.Text = prompt, .Margin = New Thickness(0, 0, 0, 4), .TextWrapping = TextWrapping.Wrap}
        DockPanel.SetDock(lbl, Dock.Top)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
        DockPanel.SetDock(buttons, Dock.Bottom)
        Dim ok As New Button With {.Content = "OK", .Width = 75, .IsDefault = True, .Margin = New Thickness(0, 0, 5, 0)}
        Dim cancel As New Button With {.Content = "Cancel", .Width = 75, .IsCancel = True}
        ' Setting DialogResult closes the window. Cancel closes it through IsCancel, which leaves
        ' DialogResult False. With an editor that accepts Return, Enter goes to the text box
        ' rather than to OK.
        AddHandler ok.Click, Sub() win.DialogResult = True
        buttons.Children.Add(ok)
        buttons.Children.Add(cancel)
        root.Children.Add(lbl)
        root.Children.Add(buttons)
        ' The editor is added last so that, under DockPanel's last-child fill, it takes the space
        ' left between the prompt and the buttons. Adding it earlier would squeeze it.
        root.Children.Add(editor)
        win.Content = root
        ' Focus is set once the window is loaded, because the box cannot take focus before it is
        ' shown. SelectAll lets typing replace any seeded text.
        AddHandler win.Loaded, Sub()
                                   editor.Focus()
                                   editor.SelectAll()
                               End Sub
        ' ShowDialog blocks until the window closes. Nothing and False both become False.
        Return win.ShowDialog() = True
    End Function

    ''' <summary>
    ''' Returns the entered text, or Nothing when the prompt is cancelled.
    ''' </summary>
    Public Function PromptInput(prompt As String, title As String) As String Implements IDialogService.PromptInput
        Dim txt As New TextBox
        ' The text is read after the window has closed. The text box still holds what was typed.
        If ShowInputWindow(title, prompt, txt, 360, 150) Then Return txt.Text
        Return Nothing
    End Function

    ''' <summary>
    ''' Edits the expression bound to the property prop. Ctrl+Space in the box lists the system
    ''' functions, system variables and data columns. Returns the edited expression, or Nothing
    ''' when the editor is cancelled.
    ''' </summary>
    Public Function ShowExpressionBindingEditor(prop As String, exp As String) As String Implements IDialogService.ShowExpressionBindingEditor
        ' The box is seeded with the current expression and accepts several lines, which scroll
        ' when they overflow.
        Dim txt As New VariablesListTextBox With {.Text = exp, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                                  .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        ' A True result returns the edited text, even if it was left unchanged.
        If ShowInputWindow("Expression Binding", String.Format("Expression for {0} (Ctrl+Space lists functions, variables and fields):", prop), txt, 480, 260) Then Return txt.Text
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the image at imgSrc, a file path or a base64 image, in a modal window.
    ''' </summary>
    Public Sub ShowImagePreview(imgSrc As String) Implements IDialogService.ShowImagePreview
        ' An empty or missing source shows no window.
        If String.IsNullOrEmpty(imgSrc) Then Return
        Dim bi As New BitmapImage
        bi.BeginInit()
        ' With OnLoad, the image is read completely during EndInit, so the file is not held open
        ' afterwards.
        bi.CacheOption = BitmapCacheOption.OnLoad
        ' A string that names an existing file is loaded from disk. Anything else is decoded as
        ' base64, and Convert.FromBase64String throws a FormatException on text that is not valid
        ' base64.
        If IO.File.Exists(imgSrc) Then
            ' GetFullPath turns a relative path into an absolute one, resolved against the current
            ' directory, for the Uri.
            bi.UriSource = New Uri(IO.Path.GetFullPath(imgSrc))
        Else
            bi.StreamSource = New IO.MemoryStream(Convert.FromBase64String(imgSrc))
        End If
        bi.EndInit()
        ' Uniform stretch fits the image inside the window and keeps its aspect ratio.
        Dim win As New Window With {.Title = "Image Preview", .Width = 640, .Height = 480, .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                    .ShowInTaskbar = False, .Owner = OwnerWindow,
                                    .Content = New System.Windows.Controls.Image With {.Source = bi, .Stretch = Stretch.Uniform, .Margin = New Thickness(8)}}
        ' The dialog's result is not used; the window only displays the image.
        win.ShowDialog()
    End Sub

End Class
