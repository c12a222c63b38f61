' Backs the assets library tool. It lists the subfolders and .dat asset files of the current
' folder, saves the active drawing's selection as a new asset file, copies an asset back into the
' drawing through the clipboard, and creates or deletes folders. Every change to the folder
' contents or to CurrentFolder goes through UpdateItems, which rebuilds Items and announces it.
' Whether each command is available depends on shared state: the attached drawing, its selection,
' the selected asset and the current folder. Each setter or drawing event that touches that state
' re-raises the matching CanExecuteChanged.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml.Serialization

Public Class AssetsLibraryVM
    Inherits ToolVM

    Public Const ToolContentId As String = "AssetsLibraryTool"
    ''' <summary>
    ''' Parameterless constructor with no main window. It builds the same commands as the other
    ''' constructor but sets no ContentId. It fills the list by assigning CurrentFolder, whose
    ''' setter rebuilds Items only when the new path differs from the field's current value.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, "AssetsLibrary")
        ' Adding needs an attached drawing and a non-empty selection array, which arrives as the
        ' command parameter.
        AddAssetCommand = New RelayCommand(Of DrawingObject())(AddressOf AddAsset_Executed,
                                                              Function(selection)
                                                                  Return _Drawing IsNot Nothing AndAlso
                                                                      selection IsNot Nothing AndAlso selection.Length > 0
                                                              End Function, False)
        DeleteCommand = New RelayCommand(Of AssetItem)(AddressOf Delete_Executed, Function(asset) asset IsNot Nothing, False)
        CopyToDrawingCommand = New RelayCommand(Of AssetItem)(AddressOf CopyToDrawing_Executed, Function(asset) _Drawing IsNot Nothing AndAlso asset IsNot Nothing AndAlso Not asset.IsFolder, False)
        AddFolderCommand = New RelayCommand(AddressOf AddFolder_Executed, Function() True, False)
        ' Disabled while at the library root; the check is an exact string comparison with
        ' General.ASSETS_FOLDER_PATH.
        GoToParentFolderCommand = New RelayCommand(AddressOf GoToParentFolder_Executed, Function() _CurrentFolder <> General.ASSETS_FOLDER_PATH, False)
        CurrentFolder = "C:\ProgramData\BridaTor\Assets"
    End Sub
    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Assets Library")
        AddAssetCommand = New RelayCommand(Of DrawingObject())(AddressOf AddAsset_Executed,
                                                              Function(selection)
                                                                  Return _Drawing IsNot Nothing AndAlso
                                                                      selection IsNot Nothing AndAlso selection.Length > 0
                                                              End Function, False)
        DeleteCommand = New RelayCommand(Of AssetItem)(AddressOf Delete_Executed, Function(asset) asset IsNot Nothing, False)
        CopyToDrawingCommand = New RelayCommand(Of AssetItem)(AddressOf CopyToDrawing_Executed, Function(asset) _Drawing IsNot Nothing AndAlso asset IsNot Nothing AndAlso Not asset.IsFolder, False)
        AddFolderCommand = New RelayCommand(AddressOf AddFolder_Executed, Function() True, False)
        GoToParentFolderCommand = New RelayCommand(AddressOf GoToParentFolder_Executed, Function() _CurrentFolder <> General.ASSETS_FOLDER_PATH, False)

        ContentId = ToolContentId
        ' The field already starts at the root path, so no setter runs here and the list has to be
        ' filled explicitly.
        UpdateItems()
    End Sub
    Protected Overrides Sub OnDrawingChanging()
        MyBase.OnDrawingChanging()
        If _Drawing IsNot Nothing Then
            ' Detaches from whatever drawing _Drawing holds at this point. This pairs with the
            ' AddHandler in OnDrawingChanged, so a drawing that is detached and attached again
            ' never gets the handler twice.
            RemoveHandler _Drawing.PropertyChanged, AddressOf _Drawing_PropertyChanged
        End If
    End Sub
    Protected Overrides Sub OnDrawingChanged(value As DrawingVM)
        MyBase.OnDrawingChanged(value)
        ' Both can-execute checks read _Drawing, so they are re-queried on every switch, including
        ' a switch to Nothing.
        AddAssetCommand.RaiseCanExecuteChanged()
        CopyToDrawingCommand.RaiseCanExecuteChanged()
        If _Drawing IsNot Nothing Then
            AddHandler _Drawing.PropertyChanged, AddressOf _Drawing_PropertyChanged
        End If
    End Sub
    Private Sub _Drawing_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a change of Selection affects whether an asset can be added.
        If e.PropertyName = "Selection" Then
            AddAssetCommand.RaiseCanExecuteChanged()
        End If
    End Sub

#Region "Properties"
    Private _CurrentFolder As String = General.ASSETS_FOLDER_PATH
    Public Property CurrentFolder As String
        Get
            Return _CurrentFolder
        End Get
        Set(value As String)
            ' Assigning the same path does nothing, so the folder is not read again.
            If value <> _CurrentFolder Then
                [Set](NameOf(CurrentFolder), _CurrentFolder, value)
                UpdateItems()
                GoToParentFolderCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _Items As New List(Of AssetItem)
    Public Property Items As List(Of AssetItem)
        Get
            Return _Items
        End Get
        Set(value As List(Of AssetItem))
            _Items = value
        End Set
    End Property
    Private _SelectedAsset As AssetItem = Nothing
    Public Property SelectedAsset As AssetItem
        Get
            Return _SelectedAsset
        End Get
        Set(value As AssetItem)
            [Set](NameOf(SelectedAsset), _SelectedAsset, value)
            RaisePropertyChanged(NameOf(SelectedAsset))
            ' Copy and delete both depend on the selected asset, so they are re-evaluated on every
            ' change.
            CopyToDrawingCommand.RaiseCanExecuteChanged()
            DeleteCommand.RaiseCanExecuteChanged()
        End Set
    End Property
#End Region
#Region "Commands"
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AddAssetCommand As RelayCommand(Of DrawingObject())
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property DeleteCommand As RelayCommand(Of AssetItem)
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property CopyToDrawingCommand As RelayCommand(Of AssetItem)
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property AddFolderCommand As RelayCommand
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property GoToParentFolderCommand As RelayCommand
#End Region
#Region "Methods"
    Private Sub UpdateItems()
        ' A fresh list replaces the old one, so bindings get a new instance when Items is
        ' announced. A missing or Nothing folder yields an empty list. Folders are added first,
        ' then .dat files, each in the order the file system returns them.
        _Items = New List(Of AssetItem)
        If _CurrentFolder IsNot Nothing AndAlso Directory.Exists(_CurrentFolder) Then
            Dim folders() As String = Directory.GetDirectories(_CurrentFolder)
            Dim assets() As String = Directory.GetFiles(_CurrentFolder, "*.dat")
            _Items.AddRange(folders.Select(Function(d) New AssetItem(d)))
            _Items.AddRange(assets.Select(Function(d) New AssetItem(d)))
        End If
        RaisePropertyChanged(NameOf(Items))
    End Sub

    Private Sub GoToParentFolder_Executed()
        ' Moves one level up; the command's can-execute keeps this from running at the root.
        CurrentFolder = Directory.GetParent(_CurrentFolder).FullName
    End Sub
    Private Sub AddFolder_Executed()
        Dim newName As String = ViewModelLocator.DlgService.PromptInput("Please enter folder name:", "New Folder")
        ' If the prompt gives back Nothing, this test fails as well, because VB compares Nothing
        ' equal to an empty string. Invalid names and IO errors are shown in a message box, and
        ' the list is left as it was.
        If newName <> "" Then
            Try
                Directory.CreateDirectory(Path.Combine(_CurrentFolder, newName))
                UpdateItems()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
    Private Sub CopyToDrawing_Executed(asset As AssetItem)
        If _Drawing IsNot Nothing AndAlso asset IsNot Nothing AndAlso Not asset.IsFolder Then
            ' The asset's content goes onto the clipboard under the XPBSelection format, and then
            ' the drawing's own paste command runs, so inserting an asset follows the same path as
            ' a normal paste. Whatever the clipboard held before is replaced.
            Clipboard.SetData("XPBSelection", asset.Content)
            _Drawing.PasteCommand.Execute(Nothing)
        End If
    End Sub
    Private Sub Delete_Executed(asset As AssetItem)
        If asset IsNot Nothing Then
            If asset.IsFolder Then
                ' The count covers only .dat files directly inside the folder, not those in
                ' subfolders, although the delete below is recursive.
                If ViewModelLocator.DlgService.AskBooleanQuestion("Are you sure you want to delete selected folder and all assets within it? Selected folder contains " & Directory.GetFiles(asset.Path, "*.dat").Length.ToString & " asset files.") Then
                    Try
                        Directory.Delete(asset.Path, True)
                        UpdateItems()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Else
                If ViewModelLocator.DlgService.AskBooleanQuestion("Are you sure you want to delete selected asset?") Then
                    Try
                        File.Delete(asset.Path)
                        UpdateItems()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub
    Private Sub AddAsset_Executed(DObjs As DrawingObject())
        If Not Directory.Exists(General.ASSETS_FOLDER_PATH) Then Directory.CreateDirectory(General.ASSETS_FOLDER_PATH)
        ' The asset is named after the first selected object. Each character that is invalid in a
        ' file name becomes an underscore, so "A/B" gives "A_B".
        Dim assetName As String = DObjs(0).Name
        Dim invalids() As Char = Path.GetInvalidFileNameChars
        For i As Integer = 0 To invalids.Length - 1
            assetName = assetName.Replace(invalids(i), "_"c)
        Next
        Dim assetFilePath As String = Path.Combine(CurrentFolder, assetName & ".dat")
        ' A taken name gets a counter: if A_B.dat exists it tries A_B_1.dat, then A_B_2.dat, until
        ' a free name is found in the current folder.
        Dim suffix = 1
        While File.Exists(assetFilePath)
            assetFilePath = Path.Combine(CurrentFolder, assetName & "_" & suffix & ".dat")
            suffix += 1
        End While
        Try
            Dim xm As XElement = XElement.Parse(DrawingSerializer.ExportToXML(DObjs.ToList))
            ' The exported XML is trimmed before saving. Layer elements sitting directly under a
            ' DrawingObject are removed, and so is every Transform element that carries a Ref
            ' attribute, so the file holds the objects without those links. The result is written
            ' unindented.
            xm.Descendants.Where(Function(de) de.Name.LocalName = "Layer" AndAlso de.Parent.Name.LocalName = "DrawingObject").Remove
            xm.Descendants.Where(Function(de)
                                     Return de.Name.LocalName = "Transform" AndAlso de.Attributes.Any(Function(a) a.Name.LocalName = "Ref")
                                 End Function).Remove
            File.WriteAllText(assetFilePath, xm.ToString(SaveOptions.DisableFormatting))
            UpdateItems()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region
End Class
