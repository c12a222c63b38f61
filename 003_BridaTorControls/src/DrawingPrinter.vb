' Turns print and preview requests that arrive as messenger messages into WPF print jobs or a
' preview window for a drawing. Create builds an instance, and its constructor subscribes to
' ApplicationMessage(Of PrintMessageArgs). The handler then dispatches on the message type. A
' preview is exported to a FixedDocument and shown modally. Printing either asks the user through
' a PrintDialog or, when page settings are supplied, picks a print queue by printer name without
' any UI. Both print paths settle the duplex mode through CheckAndReportDuplex and size a
' DrawingPaginator to the dialog's printable area before the job is sent.
Imports System.Printing
Imports System.Windows
Imports GalaSoft.MvvmLight.Messaging
Imports BridaTor.Common
Imports BridaTor.VM

Public Class DrawingPrinter

    ''' <summary>
    ''' The constructor is private, so instances come from here. The returned instance must stay
    ''' referenced, because the messenger subscription is made with keepTargetAlive False and the
    ''' messenger does not hold it.
    ''' </summary>
    Public Shared Function Create(main As Window) As DrawingPrinter
        Return New DrawingPrinter(main)
    End Function
    Private _MainWindow As Window

    Private Sub New(main As Window)
        _MainWindow = main
        Messenger.Default.Register(Of ApplicationMessage(Of PrintMessageArgs))(Me, AddressOf HandlePrintMessage, False)

    End Sub

    ''' <summary>
    ''' Other message types are ignored. Only the page-settings variant passes Settings and
    ''' RaiseExceptionOnError, so a plain print request always opens the dialog.
    ''' </summary>
    Private Sub HandlePrintMessage(m As ApplicationMessage(Of PrintMessageArgs))
        If m.Message = ApplicationMessageType.PrintDrawing Then
            PrintDrawing(m.Content.Drawing, m.Content.DesignerVersion)
        ElseIf m.Message = ApplicationMessageType.PrintPreview Then
            PreviewDrawing(m.Content.Drawing, m.Content.DesignerVersion)
        ElseIf m.Message = ApplicationMessageType.PrintDrawingWithPageSettings Then
            PrintDrawing(m.Content.Drawing, m.Content.DesignerVersion, m.Content.Settings, m.Content.RaiseExceptionOnError)
        End If
    End Sub

    Private Sub PreviewDrawing(dvm As DrawingVM, designerVersion As Boolean)
        Dim paginator As New DrawingPaginator(dvm)
        Dim doc As System.Windows.Documents.FixedDocument = paginator.ExportToFixedDocument(designerVersion)

        Dim printpreviewWindow As New PrintPreviewWindow
        printpreviewWindow.DV.Document = doc
        printpreviewWindow.Owner = _MainWindow
        printpreviewWindow.WindowState = WindowState.Maximized
        printpreviewWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' With settings Nothing, the user picks the printer and options in a dialog, and cancelling
    ''' ends without printing. With settings, the queue is found by printer name with no UI. A
    ''' missing queue or missing capabilities then either posts a status message or throws,
    ''' depending on RaiseExceptionOnError.
    ''' </summary>
    Friend Sub PrintDrawing(dvm As DrawingVM, designerVersion As Boolean, Optional settings As System.Drawing.Printing.PageSettings = Nothing, Optional RaiseExceptionOnError As Boolean = False)

        Dim printDialog As New System.Windows.Controls.PrintDialog
        Dim capabilities As PrintCapabilities
        Dim paginator As DrawingPaginator
        If settings Is Nothing Then
            If printDialog.ShowDialog() <> True Then Return
            capabilities = printDialog.PrintQueue.GetPrintCapabilities(printDialog.PrintTicket)
            If capabilities Is Nothing Then Return
            ' A ticket that leaves Duplexing unset counts as one-sided for the back-side check.
            Dim requestedDuplexing As System.Printing.Duplexing = System.Printing.Duplexing.OneSided
            If printDialog.PrintTicket.Duplexing IsNot Nothing Then
                requestedDuplexing = printDialog.PrintTicket.Duplexing.Value
            End If
            ' The check may change requestedDuplexing through ByRef, so the ticket is written only
            ' afterwards.
            CheckAndReportDuplex(capabilities.DuplexingCapability, requestedDuplexing, dvm)
            printDialog.PrintTicket.Duplexing = requestedDuplexing
            ' The orientation is set before the printable area is read, so a landscape drawing
            ' is laid out on landscape pages.
            If dvm.PrintSettings.IsLandscape Then
                printDialog.PrintTicket.PageOrientation = PageOrientation.Landscape
            End If
            paginator = New DrawingPaginator(dvm, capabilities)
            paginator.PageSize = New Size(printDialog.PrintableAreaWidth, printDialog.PrintableAreaHeight)

        Else
            Dim types As EnumeratedPrintQueueTypes() = New EnumeratedPrintQueueTypes() {EnumeratedPrintQueueTypes.Local, EnumeratedPrintQueueTypes.Connections}
            Dim localPrintServer As New System.Printing.PrintServer()

            ' The first local or connected queue whose FullName contains the requested name,
            ' compared case-sensitively, is used. A short name can therefore match a printer
            ' listed earlier.
            Dim pq = localPrintServer.GetPrintQueues(types).FirstOrDefault(Function(ByVal p) p.FullName.Contains(settings.PrinterSettings.PrinterName))
            If pq Is Nothing Then
                If Not RaiseExceptionOnError Then
                    ViewModelLocator.Main.NotifyStatusUpdate("No matching printer", 0, StatusIcon.None)
                    Exit Sub
                End If
                Throw New Exception("No Matchin Printer Found")
            End If
            printDialog.PrintQueue = pq
            ' Capabilities are read before the ticket below is set, so they do not reflect the
            ' copy count or orientation chosen here.
            capabilities = pq.GetPrintCapabilities()
            If capabilities Is Nothing Then
                If Not RaiseExceptionOnError Then
                    ViewModelLocator.Main.NotifyStatusUpdate("Print Capabilities object is null", 0, StatusIcon.None)
                    Exit Sub
                End If
                Throw New Exception("Failed to get Print Capabilities from Printer")
            End If

            ' On this path the request starts one-sided; the check turns it two-sided when the
            ' badge has a back side and the printer can duplex.
            Dim requestedDuplexing As System.Printing.Duplexing = System.Printing.Duplexing.OneSided

            ' The printer's default ticket replaces the dialog's, so only copies, duplex and
            ' orientation differ from the printer defaults.
            printDialog.PrintTicket = pq.DefaultPrintTicket
            printDialog.PrintTicket.CopyCount = settings.PrinterSettings.Copies
            CheckAndReportDuplex(capabilities.DuplexingCapability, requestedDuplexing, dvm)
            printDialog.PrintTicket.Duplexing = requestedDuplexing
            ' Orientation on this path follows the passed PageSettings, not the drawing's
            ' PrintSettings. It is set both ways, so a landscape printer default is overridden for
            ' portrait requests.
            If settings.Landscape = True Then
                printDialog.PrintTicket.PageOrientation = PageOrientation.Landscape
            Else
                printDialog.PrintTicket.PageOrientation = PageOrientation.Portrait
            End If

            paginator = New DrawingPaginator(dvm, capabilities)
            paginator.PageSize = New Size(printDialog.PrintableAreaWidth, printDialog.PrintableAreaHeight)
        End If


        ' The designer version goes through a FixedDocument exported with the capabilities;
        ' otherwise the DrawingPaginator itself is printed. The drawing's FullPath names the job
        ' in both cases.
        If designerVersion Then
            Dim doc As System.Windows.Documents.FixedDocument = paginator.ExportToFixedDocument(True, capabilities)
            printDialog.PrintDocument(doc.DocumentPaginator, dvm.FullPath)
        Else
            printDialog.PrintDocument(paginator, dvm.FullPath)
        End If

    End Sub

    ''' <summary>
    ''' A badge with a back side and a one-sided request gets message 1 and a two-sided request
    ''' (long edge first) if the printer supports two-sided printing, or message 2 if it does
    ''' not. A badge with no back side and a two-sided request gets message 3.
    ''' </summary>
    Private Sub CheckAndReportDuplex(ByVal printerDuplexing As System.Collections.ObjectModel.ReadOnlyCollection(Of Duplexing), ByRef requestedDuplexing As Duplexing, dvm As DrawingVM)
        ' A back side means at least one back child. With a back side and a request that is
        ' already two-sided, the request is kept and no message is posted.
        If dvm.BackChildren.Count > 0 Then
            If requestedDuplexing = Duplexing.OneSided Then
                If printerDuplexing.Contains(Duplexing.TwoSidedLongEdge) OrElse printerDuplexing.Contains(Duplexing.TwoSidedShortEdge) Then
                    ViewModelLocator.Main.NotifyStatusUpdate(My.Resources.DrawingPrinter_Msg_Duplex_1, 0, StatusIcon.None)
                    If printerDuplexing.Contains(Duplexing.TwoSidedLongEdge) Then
                        requestedDuplexing = Duplexing.TwoSidedLongEdge
                    Else
                        requestedDuplexing = Duplexing.TwoSidedShortEdge
                    End If
                Else
                    ViewModelLocator.Main.NotifyStatusUpdate(My.Resources.DrawingPrinter_Msg_Duplex_2, 0, StatusIcon.None)
                End If
            End If
        Else
            ' The two-sided request is only reported; it is not reset to one-sided.
            If requestedDuplexing <> Duplexing.OneSided Then
                ViewModelLocator.Main.NotifyStatusUpdate(My.Resources.DrawingPrinter_Msg_Duplex_3, 0, StatusIcon.None)
            End If
        End If
    End Sub

End Class
