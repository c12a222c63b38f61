' Hosts the shared webcam player from ViewModelLocator inside this control and routes the connect,
' capture and resize actions to a CamCaptureVM taken from DataContext. The constructor takes the
' single player instance out of any Grid it sits in, stopping its streaming, and places it in row
' 1 of mainGrid. Each handler dereferences VM, so DataContext must already hold a CamCaptureVM
' before the buttons or the canvas raise events.
Imports System.IO
Imports System.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports BridaTor.VM

Public Class CamCaptureWrapper
    Inherits UserControl

    ' Dependency properties
    Public Shared ReadOnly CameraFocusBrushProperty As DependencyProperty =
            DependencyProperty.Register("CameraFocusBrush",
                                        GetType(Brush),
                                        GetType(CamCaptureWrapper),
                                        New PropertyMetadata(Brushes.White))

    ''' <summary>
    ''' Set only by the DataContextChanged handler; a DataContext of another type makes the CType
    ''' there throw.
    ''' </summary>
    Private VM As CamCaptureVM

#Region "Constructor"
    Public Sub New()
        InitializeComponent()
        Dim player As WpfCap.CapPlayer = ViewModelLocator.CamCaptureService
        player.FrameRate = 10

        ' Stretch the image uniformly to fill the destination dimensions.
        player.Stretch = Stretch.Uniform

        player.HorizontalAlignment = HorizontalAlignment.Stretch
        player.VerticalAlignment = VerticalAlignment.Stretch
        ' An element can have only one logical parent, so the shared player must leave its
        ' previous Grid before mainGrid.Children.Add. CType throws if that parent is not a Grid
        ' and gives Nothing when there is no parent.
        Dim parent = CType(player.Parent, Grid)
        If Not parent Is Nothing Then
            parent.Children.Remove(player)
            ' Stopping the player while moving it leaves it idle when it arrives in this control.
            player.StopStreaming()

        End If
        mainGrid.Children.Add(player)
        Grid.SetRow(player, 1)
        AddHandler DataContextChanged, Sub()
                                           VM = CType(DataContext, CamCaptureVM)
                                       End Sub

    End Sub

#End Region

#Region "Properties"
    Public Property CameraFocusBrush() As Brush
        Get
            Return GetValue(CameraFocusBrushProperty)
        End Get
        Set(value As Brush)
            SetValue(CameraFocusBrushProperty, value)
        End Set
    End Property

#End Region

#Region "Event Handlers"
    Private Sub btnConnect_Click(sender As Object, e As RoutedEventArgs)
        ' The branch depends on VM.IsStreaming as read before the command runs. The button image,
        ' label and capture button are then set for the new state, so capture stays enabled only
        ' while streaming. Both resource keys must hold BitmapImages, or the CType throws.
        If VM.IsStreaming Then
            VM.StopStreamingCommand.Execute(Nothing)
            ConnectButtonImage.Source = CType(Resources("ConnectImage"), BitmapImage)
            ConnectButtonLabel.Text = "Connect"
            btnCapture.IsEnabled = False
        Else
            VM.StartStreamingCommand.Execute(Nothing)
            ConnectButtonImage.Source = CType(Resources("DisconnectImage"), BitmapImage)
            ConnectButtonLabel.Text = "Disconnect"
            btnCapture.IsEnabled = True
        End If
    End Sub

    Private Sub btnCapture_Click(sender As Object, e As RoutedEventArgs)
        PlayCaptureSound()
        ' The shutter sound plays before the capture command runs. The command receives one tuple:
        ' the first selected row, or Nothing when no row is selected, then -1, then the current
        ' ShowCrop value.
        Dim selectedRows = ViewModelLocator.Main.ActiveDrawing.DataSource.Table.SelectedRows
        ' We know there is only 1 selected row
        VM.CaptureCommand.Execute((If(selectedRows.Count > 0, selectedRows(0), Nothing), -1, VM.ShowCrop))
    End Sub

    Private Shared Sub PlayCaptureSound()
        Dim resourceStream = Application.GetResourceStream(New Uri("pack://application:,,,/BDDesktop;component/Resources/CameraShutter.wav"))
        If Not resourceStream Is Nothing Then
            Using stream As Stream = resourceStream.Stream
                Dim soundPlayer As New SoundPlayer(stream)
                ' Load reads the whole sound into memory synchronously, so Using can dispose the
                ' stream while the asynchronous Play continues.
                soundPlayer.Load()
                soundPlayer.Play()
            End Using
        End If
    End Sub

    Private Sub Canvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Both viewport dimensions are stored before ApplyAspectRatioCommand runs, so the command
        ' works with the canvas's new size.
        VM.ViewPortWidth = CVS.ActualWidth
        VM.ViewPortHeight = CVS.ActualHeight
        VM.ApplyAspectRatioCommand.Execute(Nothing)

    End Sub

#End Region

End Class
