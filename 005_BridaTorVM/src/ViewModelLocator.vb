Imports System.Windows.Media.Imaging
Imports GalaSoft.MvvmLight.Ioc
Imports BridaTor.Common

''' <summary>
''' Hands out the view models and services. The program registers the services (dialogs,
''' screen, camera, environment) before it first reads them; the view models are registered here.
''' </summary>
Public Class ViewModelLocator

    Shared Sub New()
        If Not SimpleIoc.Default.IsRegistered(Of MainWindowVM)() Then SimpleIoc.Default.Register(Of MainWindowVM)()
        If Not SimpleIoc.Default.IsRegistered(Of NewDrawingWindowVM)() Then SimpleIoc.Default.Register(Of NewDrawingWindowVM)()
        ' Created at once, on the thread that first uses the locator (the UI thread), so that
        ' later calls from worker threads reach it through its dispatcher.
        If Not SimpleIoc.Default.IsRegistered(Of FlipSideViewModel)() Then SimpleIoc.Default.Register(Of FlipSideViewModel)(True)
    End Sub

    Public Shared ReadOnly Property Main As MainWindowVM
        Get
            Return SimpleIoc.Default.GetInstance(Of MainWindowVM)()
        End Get
    End Property

    Public Shared ReadOnly Property NewDrawing As NewDrawingWindowVM
        Get
            Return SimpleIoc.Default.GetInstance(Of NewDrawingWindowVM)()
        End Get
    End Property

    Public Shared ReadOnly Property FlipSide As FlipSideViewModel
        Get
            Return SimpleIoc.Default.GetInstance(Of FlipSideViewModel)()
        End Get
    End Property

    Public Shared ReadOnly Property DlgService As IDialogService
        Get
            Return SimpleIoc.Default.GetInstance(Of IDialogService)()
        End Get
    End Property

    Public Shared ReadOnly Property ScreenService As IScreenService
        Get
            Return SimpleIoc.Default.GetInstance(Of IScreenService)()
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no camera service is registered.
    ''' </summary>
    Public Shared ReadOnly Property CamCaptureService As ICamCaptureService(Of BitmapSource)
        Get
            If Not SimpleIoc.Default.IsRegistered(Of ICamCaptureService(Of BitmapSource))() Then Return Nothing
            Return SimpleIoc.Default.GetInstance(Of ICamCaptureService(Of BitmapSource))()
        End Get
    End Property

    Public Shared ReadOnly Property Environment As IEnvironmentService
        Get
            Return SimpleIoc.Default.GetInstance(Of IEnvironmentService)()
        End Get
    End Property
End Class
