' Drives a camera tool panel. It picks a capture device, starts and stops streaming through the
' capture service, keeps a crop rectangle in view-port coordinates and saves captured frames as
' JPEG files next to the current drawing. A capture takes the live frame and scales it to fit the
' view port. It then shifts the crop rectangle into the scaled image's own coordinates, cuts out
' that area, writes it to disk and attaches the new photo to the drawing. The crop edges are set
' one by one or by the aspect-ratio command, which needs a live frame to learn the image
' proportions. Neither capture nor aspect-ratio fitting produces anything until streaming has
' started.
Imports BridaTor.Common
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Media
Imports System.ComponentModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.IO
Imports System.Xml.Serialization

Public Class CamCaptureVM
    Inherits ToolVM
    Public Const ToolContentId As String = "CamCaptureTool"
    ''' <summary>
    ''' Devices and IsStreaming read straight from this service, so the view learns of their changes
    ''' only when this class raises PropertyChanged for them itself.
    ''' </summary>
    Dim CapService As ICamCaptureService(Of BitmapSource) = ViewModelLocator.CamCaptureService

#Region " Constructor(s) "
    'Design-time use only
    Public Sub New()
        MyBase.New(Nothing, "Photo Capture")
    End Sub
    Public Sub New(mainVM As MainWindowVM)
        MyBase.New(mainVM, "Photo Capture")
        ContentId = ToolContentId
        ' The first available camera is chosen, so Connect streams from the one the list shows.
        _SelectedDevice = CapService?.Devices.FirstOrDefault()
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Devices As IEnumerable(Of IDName)
        Get
            Return CapService.Devices
        End Get
    End Property
    Private _SelectedDevice As IDName
    Public Property SelectedDevice As IDName
        Get
            Return _SelectedDevice
        End Get
        Set(value As IDName)
            [Set]("SelectedDevice", _SelectedDevice, value)
        End Set
    End Property

    Public ReadOnly Property IsStreaming As Boolean
        Get
            Return CapService.IsStreaming
        End Get
    End Property

    Private _ShowCrop As Boolean = False
    Public Property ShowCrop As Boolean
        Get
            Return _ShowCrop
        End Get
        Set(value As Boolean)
            ' Turning the crop overlay on refits the rectangle to the chosen ratio, while turning
            ' it off leaves the last edges in place.
            [Set]("ShowCrop", _ShowCrop, value)
            If _ShowCrop Then
                ApplyAspectRatioCommand.Execute(Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Capture and aspect-ratio fitting both scale to this size and measure the crop edges in it,
    ''' so it must hold the current display size before either runs.
    ''' </summary>
    Private _ViewPortWidth As Double
    Public Property ViewPortWidth As Double
        Get
            Return _ViewPortWidth
        End Get
        Set(value As Double)
            [Set]("ViewPortWidth", _ViewPortWidth, value)
        End Set
    End Property
    Private _ViewPortHeight As Double
    Public Property ViewPortHeight As Double
        Get
            Return _ViewPortHeight
        End Get
        Set(value As Double)
            [Set]("ViewPortHeight", _ViewPortHeight, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds either "100%" or two whole numbers joined by a colon, as parsed in
    ''' ApplyAspectRatio_Executed; an empty value disables that command.
    ''' </summary>
    Private _SelectedAspectRatio As String = "3:4"
    Public Property SelectedAspectRatio As String
        Get
            Return _SelectedAspectRatio
        End Get
        Set(value As String)
            [Set]("SelectedAspectRatio", _SelectedAspectRatio, value)
            ' The command's can-execute test reads this value, so bound controls are told to query
            ' it again.
            ApplyAspectRatioCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>
    ''' The crop edges are absolute view-port coordinates, not a size. CropWidth and CropHeight come
    ''' from opposite edges, so each setter also announces the derived value it changes.
    ''' </summary>
    Private _CropLeft As Double = 50
    Public Property CropLeft As Double
        Get
            Return _CropLeft
        End Get
        Set(value As Double)
            [Set]("CropLeft", _CropLeft, value)
            RaisePropertyChanged("CropWidth")
        End Set
    End Property
    Private _CropTop As Double = 50
    Public Property CropTop As Double
        Get
            Return _CropTop
        End Get
        Set(value As Double)
            [Set]("CropTop", _CropTop, value)
            RaisePropertyChanged("CropHeight")
        End Set
    End Property
    Private _CropRight As Double = 150
    Public Property CropRight As Double
        Get
            Return _CropRight
        End Get
        Set(value As Double)
            [Set]("CropRight", _CropRight, value)
            RaisePropertyChanged("CropWidth")
        End Set
    End Property
    Private _CropBottom As Double = 150
    Public Property CropBottom As Double
        Get
            Return _CropBottom
        End Get
        Set(value As Double)
            [Set]("CropBottom", _CropBottom, value)
            RaisePropertyChanged("CropHeight")
        End Set
    End Property
    Public ReadOnly Property CropWidth As Double
        Get
            Return _CropRight - _CropLeft
        End Get
    End Property
    Public ReadOnly Property CropHeight As Double
        Get
            Return _CropBottom - _CropTop
        End Get
    End Property

    Private _IsDragging As Boolean = False
    Public Property IsDragging As Boolean
        Get
            Return _IsDragging
        End Get
        Set(value As Boolean)
            [Set]("IsDragging", _IsDragging, value)
            RaisePropertyChanged("IsDragging")
        End Set
    End Property
    Private _IsResizing As Boolean = False
    Public Property IsResizing As Boolean
        Get
            Return _IsResizing
        End Get
        Set(value As Boolean)
            [Set]("IsResizing", _IsResizing, value)
            RaisePropertyChanged("IsResizing")
        End Set
    End Property
#End Region

#Region " Commands "
    <XmlIgnore>
    Public Property StartStreamingCommand As New RelayCommand(AddressOf StartStreaming_Executed, Function() True)
    <XmlIgnore>
    Public Property StopStreamingCommand As New RelayCommand(AddressOf StopStreaming_Executed, Function() True)
    Private Sub StartStreaming_Executed()
        ' With no camera chosen there is nothing to stream from.
        If Not CapService.IsStreaming AndAlso Me.SelectedDevice IsNot Nothing Then
            CapService.StartStreaming(Me.SelectedDevice.ID)
            ' IsStreaming has no backing field that could notify, so the change is announced here
            ' after the service call.
            Me.RaisePropertyChanged("IsStreaming")
        End If
    End Sub
    Private Sub StopStreaming_Executed()
        If CapService.IsStreaming Then
            CapService.StopStreaming()
            Me.RaisePropertyChanged("IsStreaming")
        End If
    End Sub
    <XmlIgnore>
    Public Property CaptureCommand As New RelayCommand(Of (DataRowSelect, Integer, Boolean))(AddressOf Capture_Executed, Function(args) CapService.IsStreaming, False)
    Private _lastCapture As PhotoItem
    Public ReadOnly Property LastCapture As PhotoItem
        Get
            Return _lastCapture
        End Get
    End Property
    Private Sub Capture_Executed(args As (dr As DataRowSelect, col As Integer, crop As Boolean))
        ' Cleared first, so LastCapture reads Nothing whenever this run saves no photo.
        _lastCapture = Nothing
        If CapService.IsStreaming AndAlso _Drawing IsNot Nothing Then
            Dim imgFolder As String
            ' An unsaved drawing has no file location, so photos go under My Documents, with
            ' characters that a folder name cannot hold replaced by "_".
            If _Drawing.IsNew Then
                'IF the drawing has not yet been saved
                Dim title = _Drawing.Title
                For Each c In Path.GetInvalidFileNameChars
                    title = title.Replace(c, "_")
                Next
                imgFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), $"{title}_Images")
                ViewModelLocator.Main.NotifyStatusUpdate($"Drawing has not been saved yet. Saving photos to [{imgFolder}].", 0, StatusIcon.Message)
            Else
                imgFolder = Path.Combine(Path.GetDirectoryName(_Drawing.FullPath), $"{_Drawing.Title}_Images")
            End If
            If Not Directory.Exists(imgFolder) Then Directory.CreateDirectory(imgFolder)
            ' Files are named by local time to the second, and a counter is added when that name
            ' exists. If stamp.jpg and stamp_1.jpg exist, the photo becomes stamp_2.jpg; Remove
            ' strips the four-character ".jpg".
            Dim imgPath As String = Path.Combine(imgFolder, $"{DateTime.Now.ToString("yyyyMMddHHmmss")}.jpg")
            If File.Exists(imgPath) Then
                Dim ind = 1
                Do While File.Exists(imgPath.Remove(imgPath.Length - 4) & "_" & ind.ToString & ".jpg") : ind += 1 : Loop
                imgPath = imgPath.Remove(imgPath.Length - 4) & "_" & ind.ToString & ".jpg"
            End If
            Dim img = CapService.CaptureFrame
            ' Uniform scaling keeps the frame's proportions, so the image fills the view port in
            ' one direction and leaves equal bars in the other. A 1280x720 frame in an 800x600
            ' view port becomes 800x450, with 75 units above and below.
            img = ContainBitmap(img, New Size(ViewPortWidth, ViewPortHeight), Stretch.Uniform)
            If args.crop Then
                ' The crop edges were drawn over the centred image, so half the bar is taken off
                ' the axis that has bars. In the 800x450 example, CropTop 100 becomes 25 in image
                ' coordinates. Under uniform scaling at most one axis has bars.
                Dim newleft = CropLeft, newtop = CropTop
                If ViewPortWidth > img.PixelWidth Then
                    newleft = newleft - ((ViewPortWidth - img.PixelWidth) / 2)
                ElseIf ViewPortHeight > img.PixelHeight Then
                    newtop = newtop - ((ViewPortHeight - img.PixelHeight) / 2)
                End If
                img = CropBitmap(img, New Rect(newleft, newtop, CropWidth, CropHeight))
            Else
                ' Without cropping, the rectangle covers the whole scaled image.
                img = CropBitmap(img, New Rect(0, 0, img.Width, img.Height))
            End If
            ' Nothing here means the crop rectangle lay wholly outside the scaled image.
            If img IsNot Nothing Then
                SaveBitmap(img, imgPath)
                Dim newPhoto As New PhotoItem(imgPath)
                ' A photo with no row goes to the drawing's orphan list; otherwise the row and
                ' column decide where it is matched.
                If args.dr Is Nothing Then
                    _Drawing.OrphanPhotos.Add(newPhoto)
                Else
                    _Drawing.MatchedPhotos.AddPhotoItem(args.dr, newPhoto, args.col)
                End If
                _lastCapture = newPhoto
                RaisePropertyChanged("LastCapture")
                ' OrphanPhotos is announced on the drawing after either branch.
                _Drawing.RaisePropertyChanged("OrphanPhotos")
            Else
                ViewModelLocator.DlgService.ShowMessage("Crop rectangle does not intersect with the image.", True)
            End If
        End If
    End Sub
    <XmlIgnore>
    Public Property ApplyAspectRatioCommand As New RelayCommand(AddressOf ApplyAspectRatio_Executed, Function() Not String.IsNullOrEmpty(SelectedAspectRatio))
    Private Sub ApplyAspectRatio_Executed()
        ' Only the frame's size is used, and without a live frame nothing changes.
        Dim img = CapService.CaptureFrame
        If img Is Nothing Then Exit Sub
        ' "100%" selects the whole view port, ending one unit short of its width and height.
        If SelectedAspectRatio = "100%" Then
            CropLeft = 0
            CropTop = 0
            CropRight = ViewPortWidth - 1
            CropBottom = ViewPortHeight - 1
            Exit Sub
        End If
        ' Any value other than "100%" must be two integers split by a colon, the horizontal share
        ' first and the vertical second.
        Dim parts = SelectedAspectRatio.Split(":"c)
        Dim h = CInt(parts(0))
        Dim v = CInt(parts(1))
        ' The fitted image rectangle gives both the crop's limits and its offset inside the view
        ' port.
        Dim rect = ContainRect(New Rect(0, 0, CSng(img.Width), CSng(img.Height)), New Size(ViewPortWidth, ViewPortHeight), Stretch.Uniform)
        Dim newCrop = GetCroppedRectangle(rect, h, v)
        ' GetCroppedRectangle works relative to the image rectangle, so its origin is added back.
        ' For 1280x720 in 800x600 at 3:4, the image rectangle is (0,75,800,450) and the crop is
        ' 337.5 by 450, centred at 231.25. That gives edges 231.25, 75, 568.75 and 525.
        CropLeft = newCrop.Left + rect.Left
        CropTop = newCrop.Top + rect.Top
        CropRight = newCrop.Right + rect.Left
        CropBottom = newCrop.Bottom + rect.Top
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Encodes at JPEG quality 80 and overwrites any file already at the path; Capture_Executed
    ''' picks an unused name first.
    ''' </summary>
    Private Sub SaveBitmap(bmp As BitmapSource, path As String)
        Dim encoder As New JpegBitmapEncoder()
        encoder.QualityLevel = 80
        encoder.Frames.Add(BitmapFrame.Create(bmp))
        Using fileStream As New FileStream(path, FileMode.Create)
            encoder.Save(fileStream)
        End Using
    End Sub
    ''' <summary>
    ''' Clamps the rectangle to the image and returns Nothing if none of it remains. Otherwise CInt
    ''' rounds the rectangle to whole pixels before cutting.
    ''' </summary>
    Private Shared Function CropBitmap(pImg As BitmapSource, cropRect As Rect) As BitmapSource
        'Trim the cropRectangle to the boundaries of the Image
        cropRect.Intersect(New Rect(0.0, 0.0, pImg.Width, pImg.Height))
        If cropRect = Rect.Empty Then
            Return Nothing
        Else
            Dim cbmp As New CroppedBitmap(pImg, New Int32Rect(CInt(cropRect.X), CInt(cropRect.Y), CInt(cropRect.Width), CInt(cropRect.Height)))
            Dim wb = New WriteableBitmap(cbmp)
            Dim cln = wb.Clone
            Return cbmp
        End If
    End Function
    Private Shared Function ContainBitmap(pImg As BitmapSource, pFitIntoBox As Size, pFitMode As Stretch) As BitmapSource
        ' The scale factors compare the fitted size with the pixel size, so the output's pixel
        ' size equals the fitted rectangle's size.
        Dim targetRect As Rect = ContainRect(New Rect(0.0, 0.0, pImg.Width, pImg.Height), pFitIntoBox, pFitMode)
        Return New TransformedBitmap(pImg, New ScaleTransform(targetRect.Width / pImg.PixelWidth, targetRect.Height / pImg.PixelHeight, 0.0, 0.0))
    End Function
    ''' <summary>
    ''' Returns where a rectangle of pRect's size lands when fitted and centred in the box; the
    ''' position of pRect is ignored.
    ''' </summary>
    Private Shared Function ContainRect(pRect As Rect, pFitIntoBox As Size, pFitMode As Stretch) As Rect
        Dim boxratiox As Double = (pFitIntoBox.Width / pRect.Width)
        Dim boxratioy As Double = (pFitIntoBox.Height / pRect.Height)
        Dim target As Rect
        Select Case pFitMode
            Case Stretch.Fill
                'Getting the fill adjusted rectangle is simply the whole box...
                target = New Rect(0.0, 0.0, pFitIntoBox.Width, pFitIntoBox.Height)

            Case Stretch.Uniform
                ' The smaller ratio makes the whole rectangle fit. For 1280x720 into 800x600 the
                ' ratios are 0.625 and 0.833, giving 800x450 at (0,75).
                Dim factor As Double = Math.Min(boxratiox, boxratioy)
                Dim width As Double = pRect.Width * factor
                Dim height As Double = pRect.Height * factor
                target = New Rect(((pFitIntoBox.Width - width) / 2.0), ((pFitIntoBox.Height - height) / 2.0), width, height)

            Case Stretch.UniformToFill
                ' The larger ratio covers the box and splits the overflow evenly, which gives
                ' negative offsets. The same example yields about 1066.7x600 at (-133.3,0).
                Dim factor As Double = Math.Max(boxratiox, boxratioy)
                target = New Rect(((pFitIntoBox.Width - (pRect.Width * factor)) / 2.0), ((pFitIntoBox.Height - (pRect.Height * factor)) / 2.0), (pRect.Width * factor), (pRect.Height * factor))
        End Select
        Return target
    End Function
    ''' <summary>
    ''' Returns the largest rectangle of ratio h:v centred inside pOriginalRect, with coordinates
    ''' relative to its top-left corner; -1 on either side keeps the original.
    ''' </summary>
    Private Shared Function GetCroppedRectangle(pOriginalRect As Rect, pAspectRatioH As Integer, pAspectRatioV As Integer) As Rect
        'Generate a new rectangle that fits into the old one but with a new aspectratio
        If pAspectRatioH = -1 OrElse pAspectRatioV = -1 Then Return pOriginalRect
        Dim vwidth As Double
        Dim vheight As Double
        Dim lAspectRatioH As Double = (pOriginalRect.Width / pAspectRatioH)
        Dim lAspectRatioV As Double = (pOriginalRect.Height / pAspectRatioV)
        ' Whichever side gives the smaller unit decides. For 800x450 at 3:4 the units are 266.7
        ' and 112.5, so the height is kept and the width becomes 112.5 * 3 = 337.5.
        If lAspectRatioH < lAspectRatioV Then
            vheight = lAspectRatioH * pAspectRatioV
            vwidth = pOriginalRect.Width
        Else
            vwidth = lAspectRatioV * pAspectRatioH
            vheight = pOriginalRect.Height
        End If
        Dim vleft = ((pOriginalRect.Width - vwidth) / 2)
        Dim vtop = ((pOriginalRect.Height - vheight) / 2)
        Dim vright = ((pOriginalRect.Width + vwidth) / 2)
        Dim vbottom = ((pOriginalRect.Height + vheight) / 2)
        Return New Rect(vleft, vtop, (vright - vleft), (vbottom - vtop))
    End Function
#End Region

End Class
