' Starts the desktop application. OnStartup registers services with SimpleIoc, loads license data
' when a license file exists, initializes the main view model, builds the main window and shows it
' modally, so OnStartup returns only after that window closes. With no license file, or an expired
' or unregistered one, a cancellable 15-minute timer later closes the window on the UI thread, and
' a ClosingProgram message cancels that timer. A terminating unhandled exception is logged to a
' desktop file, and the user gets a last chance to save drawings with unsaved changes. The shared
' license field filled at startup backs the read-only properties used by the help and about views.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports BridaTor.VM
Imports BridaTor.Common
Imports BridaTor.Controls
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Ioc
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports WpfCap

Public Class Application
    Private _AutoKill As Task
    ''' <summary>
    ''' Shared by the trial timer and the ClosingProgram handler; cancelling it ends the delay
    ''' before it fires.
    ''' </summary>
    Private _AutoKillCancellationToken As New CancellationTokenSource
    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        SimpleIoc.Default.Register(Of IDialogService, DialogService)()
        SimpleIoc.Default.Register(Of IScreenService, ScreenService)()
        SimpleIoc.Default.Register(Of ICamCaptureService(Of Media.Imaging.BitmapSource), CapPlayer)()
        SimpleIoc.Default.Register(Of IEnvironmentService, EnvironmentService)()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Application_UnhandledException

        ' License.Check runs only when this file exists; otherwise _LicenseInfo keeps its default
        ' instance and the trial branch below is taken.
        Dim licFile As String = IO.Path.Combine(General.APP_DATA_FOLDER_PATH, "BridaTor.lic")
        Dim checkLicense As Boolean = False
        If File.Exists(licFile) Then
            checkLicense = True
            _LicenseInfo = License.Check(licFile)
        End If
        ' Captures the UI dispatcher for MvvmLight's DispatcherHelper; it is called here on the UI
        ' thread, ahead of the view model setup.
        DispatcherHelper.Initialize()
        ViewModelLocator.Main.Unit = My.Settings.DefaultUnit
        ViewModelLocator.Main.Initialize(ViewModelLocator.Environment)
        Dim mw As New MainWindow()
        ' The True argument makes SimpleIoc create the printer at once, through a factory that
        ' closes over the main window.
        SimpleIoc.Default.Register(Of DrawingPrinter)(Function() DrawingPrinter.Create(mw), True)

        ' OrElse short-circuits, so the license status is read only when a license file was
        ' checked.
        If Not checkLicense OrElse _LicenseInfo.Status = License.LicenseStatus.Expired OrElse _LicenseInfo.Status = License.LicenseStatus.Unregistered Then
            Dim autoKillDelay = 15 'in minutes
            _AutoKill = Nothing
            ' The delay is 15 * 60 * 1000 = 900000 ms. The continuation runs off the UI thread,
            ' hence Dispatcher.Invoke; if the token was cancelled first, tsk.IsCanceled is True
            ' and nothing happens.
            _AutoKill = Task.Delay(autoKillDelay * 60 * 1000, _AutoKillCancellationToken.Token).ContinueWith(
                Sub(tsk)
                    If Not tsk.IsCanceled Then
                        Dispatcher.Invoke(
                            Sub()
                                System.Windows.Forms.MessageBox.Show("Thank you for trying out BridaTor. Please contact Ralvaria to purchase a license." _
                                                                     + Environment.NewLine + "Ralvaria Inc." _
                                                                     + Environment.NewLine + "sales@ralvaria.example" _
                                                                     + Environment.NewLine + "(555) 010-0199")
                                ' CloseContainsCancel is cleared on each drawing before mw.Close
                                ' is called.
                                For Each d In ViewModelLocator.Main.Drawings
                                    d.CloseContainsCancel = False
                                Next
                                mw.Close()
                            End Sub)
                    End If
                End Sub)
            If _AutoKill IsNot Nothing Then
                System.Windows.Forms.MessageBox.Show(New System.Windows.Forms.NativeWindow(), String.Format("This copy of BridaTor is not registered. The program will automatically close after {0} minutes.", autoKillDelay), "BridaTor", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            End If
        End If
        ' _AutoKill is set only in the trial branch, so a licensed run registers no handler.
        If _AutoKill IsNot Nothing Then
            Messenger.Default.Register(Of ApplicationMessage)(Me,
                                                                 Sub(m As ApplicationMessage)
                                                                     If m.Content = ApplicationMessageType.ClosingProgram Then
                                                                         _AutoKillCancellationToken.Cancel()
                                                                     End If
                                                                 End Sub)
        End If

        ' ShowDialog blocks here until the main window closes.
        mw.ShowDialog()
    End Sub
    Private Sub Application_UnhandledException(sender As Object,
                              e As UnhandledExceptionEventArgs)
        ' Non-terminating exceptions skip logging and prompts. The Static flag outlives each call,
        ' so a second terminating exception that arrives while the message is open is logged and
        ' then returns early.
        If e.IsTerminating Then
            Dim hardwareInfo As String = ""
            WriteToLogFile(TryCast(e.ExceptionObject, Exception), hardwareInfo)
            Static showingMessage As Boolean = False
            If showingMessage Then Return
            showingMessage = True
            ' hardwareInfo holds the hardware list that WriteToLogFile put in its ByRef argument.
            ViewModelLocator.DlgService.ShowMessage("Critical Application Error Log saved to desktop file." + vbNewLine +
            hardwareInfo + vbNewLine +
            "Please email this file to support@ralvaria.example and describe what you were doing.", True)
            showingMessage = False
            ' Answering yes runs SaveAsCommand on each drawing whose IsDirty is set, one after
            ' another.
            If ViewModelLocator.DlgService.AskBooleanQuestion("Do you want to save your work? Application is going to be terminated so this is your last chance.") Then
                For Each d In ViewModelLocator.Main.Drawings
                    If d.IsDirty Then
                        d.SaveAsCommand.Execute(Nothing)
                    End If
                Next
            End If
        End If
        If TypeOf e.ExceptionObject Is Reflection.TargetInvocationException Then
            Debugger.Break()

        End If
    End Sub

#Region "Properties"


#Region "We need this for the help menu"

    ''' <summary>
    ''' You can use this to get the product version in the ribbon and dialogs like the Help/About
    ''' </summary>
    Public Shared ReadOnly Property ProductVersion As String
        Get
            ' Version.ToString(4) gives all four parts, major.minor.build.revision; the literal is
            ' returned only if GetName yields Nothing.
            Dim aN As System.Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly.GetName()
            If aN IsNot Nothing Then
                Return aN.Version.ToString(4)
            End If
            Return "2.4"
        End Get
    End Property

    ''' <summary>
    ''' It is shared so the shared properties below can read it; OnStartup replaces it only when a
    ''' license file exists.
    ''' </summary>
    Private Shared _LicenseInfo As New License.LicenseInfo
    Public Shared ReadOnly Property Customer As String
        Get
            Return _LicenseInfo.Customer
        End Get
    End Property
    Public Shared ReadOnly Property RegDate As String
        Get
            ' RegDate is nullable; a value is formatted as abbreviated month, two-digit day and
            ' four-digit year, separated by dashes.
            Return If(_LicenseInfo.RegDate Is Nothing, "N/A", _LicenseInfo.RegDate?.ToString("MMM-dd-yyyy"))
        End Get
    End Property
    Public Shared ReadOnly Property LicenseNumber As String
        Get
            Return If(String.IsNullOrEmpty(_LicenseInfo.LicenseNumber), "N/A", _LicenseInfo.LicenseNumber)
        End Get
    End Property

    ''' <summary>
    ''' A discoverable property so we can bind to it in the XAML
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> _
        Get
            ' A new AssemblyInfo is built on each read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
#End Region

#End Region
End Class
