' Image drawing object that keeps its picture as text, normally Base64 of file or downloaded
' bytes. The Source setter converts paths and http addresses to Base64 as they are assigned.
' Values starting with "[@" are kept as placeholders that baking later replaces with row values or
' photo paths. A separate DesignerSource holds a preview that the parameterless Bake copies into
' Source. Relay commands let the view pick or clear these images through the dialog service. The
' shared bitmap helpers apply a color key by converting to BGRA bytes, clearing alpha and
' re-encoding as PNG.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports BridaTor.Common
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System

Public Class Image
    Inherits RectangularObject

#Region "Common Methods"
    ''' <summary>
    ''' Each command is bound to this instance's methods, which is why Clone replaces all three.
    ''' </summary>
    Private _SelectImageCommand As RelayCommand = New RelayCommand(AddressOf SelectImage_Executed, False)
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SelectImageCommand() As RelayCommand
        Get
            Return _SelectImageCommand
        End Get
        Set(ByVal value As RelayCommand)
            _SelectImageCommand = value
        End Set
    End Property

    Private _SelectDesignerImageCommand As RelayCommand = New RelayCommand(AddressOf SelectDesignerImage_Executed, False)
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property SelectDesignerImageCommand() As RelayCommand
        Get
            Return _SelectDesignerImageCommand
        End Get
        Set(ByVal value As RelayCommand)
            _SelectDesignerImageCommand = value
        End Set
    End Property

    Private _ClearDesignerImageCommand As RelayCommand = New RelayCommand(AddressOf ClearDesignerImage_Executed, False)
    <XmlIgnore>
    <IgnoreDataMember>
    Public Property ClearDesignerImageCommand() As RelayCommand
        Get
            Return _ClearDesignerImageCommand
        End Get
        Set(ByVal value As RelayCommand)
            _ClearDesignerImageCommand = value
        End Set
    End Property

    Private Sub ClearDesignerImage_Executed()
        Me.DesignerSource = Nothing
    End Sub

    ''' <summary>
    ''' An empty path from the dialog leaves Source unchanged. Otherwise the path goes through the
    ''' Source setter, which loads the file.
    ''' </summary>
    Private Sub SelectImage_Executed()
        Dim filter As BridaTor.Common.FileFilterType = FileFilterType.Image
        Dim filepath As String = ViewModelLocator.DlgService.ShowOpen(filter, String.Empty, String.Empty)

        If filepath <> String.Empty Then
            Me.Source = filepath
        End If
    End Sub

    ''' <summary>
    ''' The preview is stored as Base64 of the file's bytes. When Source is still empty, the same
    ''' text is passed through the Source setter as well.
    ''' </summary>
    Private Sub SelectDesignerImage_Executed()
        Dim filter As BridaTor.Common.FileFilterType = FileFilterType.Image
        Dim filepath As String = ViewModelLocator.DlgService.ShowOpen(filter, String.Empty, String.Empty)

        If filepath <> String.Empty Then
            Me.DesignerSource = Convert.ToBase64String(File.ReadAllBytes(filepath))

            If (String.IsNullOrEmpty(_Source)) Then
                Me.Source = _DesignerSource
            End If
        End If
    End Sub


    ''' <summary>
    ''' Encodes the bitmap as PNG in memory and returns the bytes as Base64, the same text form that
    ''' Source and DesignerSource hold.
    ''' </summary>
    Friend Shared Function BitmapToBase64(ByVal bi As BitmapSource) As String
        Dim dataString As String

        Using ms As New MemoryStream
            Dim encoder As PngBitmapEncoder = New PngBitmapEncoder()

            Dim frame As BitmapFrame = BitmapFrame.Create(bi)
            encoder.Frames.Add(frame)
            encoder.Save(ms)

            dataString = Convert.ToBase64String(ms.ToArray())
        End Using

        Return dataString
    End Function
#End Region

#Region "DrawingObject Properties and Methods"

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Image"
        End Get
    End Property

    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

    Private _Stretch As Stretch = Stretch.Uniform
    Public Property Stretch() As Stretch
        Get
            Return _Stretch
        End Get
        Set(ByVal value As Stretch)
            MyBase.Set(Of Stretch)(_Stretch, value, "Stretch")
        End Set
    End Property

    Private _Source As String = ""
    Public Property Source() As String
        Get
            Return _Source
        End Get
        Set(ByVal value As String)
            ' The comparison is against the stored, already converted value, so assigning the same
            ' path a second time reads the file again.
            If (_Source <> value) Then
                ' Empty values and "[@" placeholders are stored untouched so that baking can still
                ' find them.
                If Not String.IsNullOrEmpty(value) AndAlso Not value.StartsWith("[@") Then
                    ' Any value beginning with http is downloaded and kept as Base64. A failed
                    ' download sets Source to Nothing and still raises the change.
                    If value.StartsWith("http") Then
                        Try
                            Using w As WebClient = New WebClient()
                                _Source = Convert.ToBase64String(w.DownloadData(value))
                            End Using
                        Catch ex As Exception
                            _Source = Nothing
                        End Try
                    Else
                        ' Values longer than 255 characters skip the file check and are stored as
                        ' given, as are shorter strings that name no existing file.
                        If value.Length <= 255 Then
                            If File.Exists(value) Then
                                _Source = Convert.ToBase64String(File.ReadAllBytes(value))
                            Else
                                _Source = value
                            End If
                        Else
                            _Source = value
                        End If
                    End If
                Else
                    _Source = value
                End If

                RaisePropertyChanged("Source")
            End If
        End Set
    End Property

    Private _DesignerSource As String = Nothing
    Public Property DesignerSource() As String
        Get
            Return _DesignerSource
        End Get
        Set(ByVal value As String)
            ' Unlike Source, the preview is stored as given, with no conversion and no equality
            ' check.
            _DesignerSource = value

            RaisePropertyChanged("DesignerSource")
        End Set
    End Property

    Private _TransparencyColor As Color = Colors.Transparent
    Public Property TransparencyColor() As Color
        Get
            Return _TransparencyColor
        End Get
        Set(ByVal value As Color)
            MyBase.Set(Of Color)(_TransparencyColor, value, "TransparencyColor")
        End Set
    End Property

    Private _TransparencyTolerance As Byte = 5
    Public Property TransparencyTolerance() As Byte
        Get
            Return _TransparencyTolerance
        End Get
        Set(ByVal value As Byte)
            MyBase.Set(Of Byte)(_TransparencyTolerance, value, "TransparencyTolerance")
        End Set
    End Property

    Private _OpacityMask As Brush = Nothing
    <Browsable(False)>
    Public Property OpacityMask() As Brush
        Get
            Return _OpacityMask
        End Get
        Set(ByVal value As Brush)
            MyBase.Set(Of Brush)(_OpacityMask, value, "OpacityMask")
        End Set
    End Property

    ''' <summary>
    ''' MyBase.Clone copies the command fields, whose delegates still target the original, so the
    ''' copy gets new commands bound to its own methods.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim Copy As Image = DirectCast(MyBase.Clone, Image)
        Copy.SelectImageCommand = New RelayCommand(AddressOf Copy.SelectImage_Executed, False)
        Copy.SelectDesignerImageCommand = New RelayCommand(AddressOf Copy.SelectDesignerImage_Executed, False)
        Copy.ClearDesignerImageCommand = New RelayCommand(AddressOf Copy.ClearDesignerImage_Executed, False)

        Return Copy
    End Function

    ''' <summary>
    ''' Copies the preview into the copy's Source field directly, which skips the setter's
    ''' conversion and change notification. A Nothing preview clears Source.
    ''' </summary>
    Public Overrides Function Bake() As DrawingObject
        Dim bo As DrawingObject = MyBase.Bake()

        DirectCast(bo, Image)._Source = DirectCast(bo, Image)._DesignerSource

        Return bo
    End Function

    ''' <summary>
    ''' Resolves Source from the row, using a Source binding if present and otherwise the variables
    ''' replaced in the current Source. Assigning through the setter then loads any resulting file
    ''' path or URL.
    ''' </summary>
    Public Overrides Function Bake(ByVal drv As DataRowView) As DrawingObject
        Dim bo As Image = DirectCast(MyBase.Bake(drv), Image)
        bo.Source = BakeInternal("Source", Me.Source, General.ToDictionary(drv))

        Return bo
    End Function

    ''' <summary>
    ''' Same as the row overload, except that photo placeholders are swapped for entries of photos
    ''' before the setter sees the value.
    ''' </summary>
    Public Overloads Function Bake(ByVal drv As DataRowView, ByVal photos As String()) As DrawingObject
        Dim bo As Image = DirectCast(MyBase.Bake(drv), Image)
        Dim val As String = BakeInternal("Source", Me.Source, General.ToDictionary(drv))

        If val.Contains("[@sys:PHOTO(") Then
            val = ReplacePhotoVariable(val, photos)
        End If

        bo.Source = val

        Return bo
    End Function

    Public Overrides Function Bake(ByVal values As Dictionary(Of String, String)) As DrawingObject
        Dim bo As Image = DirectCast(MyBase.Bake(values), Image)
        bo.Source = BakeInternal("Source", Me.Source, values)

        Return bo
    End Function

    ''' <summary>
    ''' Dictionary form of the photo overload, with the same order: resolve, replace photos, then
    ''' assign through the setter.
    ''' </summary>
    Public Overloads Function Bake(ByVal values As Dictionary(Of String, String), ByVal photos As String()) As DrawingObject
        Dim bo As Image = DirectCast(MyBase.Bake(values), Image)
        Dim val As String = BakeInternal("Source", Me.Source, values)

        If val.Contains("[@sys:PHOTO(") Then
            val = ReplacePhotoVariable(val, photos)
        End If

        bo.Source = val

        Return bo
    End Function

    ''' <summary>
    ''' Joins the base variables, the variables written inside Source and those of a Source binding.
    ''' Concat keeps any duplicates.
    ''' </summary>
    Public Overrides Function GetVariables() As String()
        Dim baseVars As String() = MyBase.GetVariables()
        Dim sourceVars As String() = ExpressionEvaluator.GetVariables(Me.Source)
        Dim bindingVars As String() = New String(-1) {}

        If ExpressionBindings.ContainsKey("Source") Then
            bindingVars = ExpressionEvaluator.GetVariables(ExpressionBindings("Source"))
        End If

        Return baseVars.Concat(sourceVars).Concat(bindingVars).ToArray()
    End Function

    Friend Shared Function ReplacePhotoVariable(ByVal propValue As String, ByVal photos As String(), Optional ByVal escapeBackslash As Boolean = False) As String
        Dim result As String

        result = Regex.Replace(propValue, "\[@sys:PHOTO\((?<Index>\d\d?)\)]", Function(m)
                                                                                  Dim i As Integer = CType(m.Groups("Index").Value, Integer) - 1

                                                                                  If i >= 0 AndAlso photos IsNot Nothing AndAlso i < photos.Count Then
                                                                                      If escapeBackslash Then
                                                                                          Return photos(i).Replace("\", "\\")
                                                                                      Else
                                                                                          Return photos(i)
                                                                                      End If
                                                                                  Else
                                                                                      Return ""
                                                                                  End If
                                                                              End Function)

        Return result
    End Function

#End Region




    ''' <summary>
    ''' Makes pixels close to TransColor fully transparent by zeroing only their alpha byte and
    ''' leaving the color bytes unchanged. Bytes are in BGRA order, so for each alpha byte i the
    ''' blue, green and red bytes sit at i-3, i-2 and i-1.
    ''' </summary>
    Public Shared Function ColorKeyBitmap(bi As System.Windows.Media.Imaging.BitmapImage, TransColor As Color, tolerance As Byte) As System.Windows.Media.Imaging.BitmapImage
        Dim Pixels As Byte() = BitmapSourceToArray(bi)
        Dim R As Integer = TransColor.R
        Dim G As Integer = TransColor.G
        Dim B As Integer = TransColor.B
        Dim length As Integer = Pixels.Length - 1
        For i As Integer = 3 To length Step 4
            ' Every channel must differ by less than tolerance. With a white key and tolerance 5,
            ' a pixel of 251, 252, 255 is cleared, but a channel at 250 differs by exactly 5 and
            ' keeps the pixel. A tolerance of 0 matches nothing.
            If (Math.Abs(Pixels(i - 3) - B) < tolerance AndAlso Math.Abs(Pixels(i - 2) - G) < tolerance AndAlso Math.Abs(Pixels(i - 1) - R) < tolerance) Then
                Pixels(i) = 0
            End If
        Next
        Return BitmapImageFromArray(Pixels, bi.DpiX, bi.DpiY, bi.PixelWidth, bi.PixelHeight)
    End Function
    ''' <summary>
    ''' Converting to Bgra32 first guarantees four bytes per pixel, in the order ColorKeyBitmap
    ''' relies on.
    ''' </summary>
    Private Shared Function BitmapSourceToArray(bitmapSource As System.Windows.Media.Imaging.BitmapSource) As Byte()


        ' Convert img to 32bit BGRA
        If bitmapSource.Format <> PixelFormats.Bgra32 Then
            bitmapSource = New FormatConvertedBitmap(bitmapSource, PixelFormats.Bgra32, Nothing, 0)
        End If

        ' Bytes per row, rounded up to whole bytes. For a 100-pixel-wide Bgra32 image this is
        ' (3200 + 7) / 8, floored to 400.
        Dim stride As Integer = Math.Floor(((bitmapSource.PixelWidth * bitmapSource.Format.BitsPerPixel) + 7) / 8)

        Dim pixels((bitmapSource.PixelHeight * stride)) As Byte
        bitmapSource.CopyPixels(pixels, stride, 0)
        Return pixels
    End Function
    ''' <summary>
    ''' Writes the bytes back with the same four-bytes-per-pixel stride they were read with, then
    ''' converts the result to a BitmapImage.
    ''' </summary>
    Private Shared Function BitmapImageFromArray(pixels As Byte(), dpiX As Double, dpiY As Double, width As Integer, height As Integer) As BitmapImage

        Dim bmp As System.Windows.Media.Imaging.WriteableBitmap = New WriteableBitmap(width, height, dpiX, dpiY, PixelFormats.Bgra32, Nothing)

        Dim stride As Integer = Math.Floor(((width * PixelFormats.Bgra32.BitsPerPixel) + 7) / 8)

        bmp.WritePixels(New Int32Rect(0, 0, width, height), pixels, stride, 0)


        Return WriteableBitmapToBitmapImage(bmp)
    End Function
    ''' <summary>
    ''' Round-trips through PNG because a BitmapImage can only be built from a source such as a
    ''' stream.
    ''' </summary>
    Private Shared Function WriteableBitmapToBitmapImage(wbm As System.Windows.Media.Imaging.WriteableBitmap) As System.Windows.Media.Imaging.BitmapImage
        Dim bmp As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage()
        Using stream As New MemoryStream()
            Dim encoder As PngBitmapEncoder = New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(wbm))
            encoder.Save(stream)
            ' Saving leaves the position at the end; the decoder reads from the start.
            stream.Position = 0
            bmp.BeginInit()
            ' OnLoad decodes everything during EndInit, so the image stays valid after the stream
            ' is disposed at End Using. Freeze makes it read-only and usable across threads.
            bmp.CacheOption = BitmapCacheOption.OnLoad
            bmp.StreamSource = stream
            bmp.EndInit()
            bmp.Freeze()
        End Using
        Return bmp
    End Function
End Class
