' Hosts one drawing for display, bitmap export and printing, for callers that may not be WPF
' applications. Open or Parse loads a DrawingVM into m_DVM, disposing any previous one. The
' drawing is baked with designer data into a read-only view model that becomes AI's DataContext,
' and a DrawingPrinter is registered in SimpleIoc to answer print messages. Every query, bitmap
' and print method works on m_DVM and throws InvalidOperationException until a drawing is loaded.
' Bitmaps are rendered off-screen from a freshly baked model, and printing runs the drawing's own
' print commands.
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight.Ioc
Imports GalaSoft.MvvmLight.Threading
Imports BridaTor.Common
Imports BridaTor.VM

Public Class DrawingViewer
    Inherits UserControl

    ''' <summary>
    ''' When no WPF Application exists, as when hosted from another UI framework, one is
    ''' created. This makes Application.Current and the generic theme resources available to the
    ''' item templates. The screen service is registered when the host has none.
    ''' </summary>
    Shared Sub New()
        If Application.Current Is Nothing Then
            ' Constructing an Application sets Application.Current, which the next lines use
            ' instead of the local variable.
            Dim app As New Application()
            Dim resources = TryCast(Application.LoadComponent(New System.Uri("BridaTor.Controls;component/themes/generic.xaml", UriKind.Relative)), ResourceDictionary)
            Application.Current.Resources.MergedDictionaries.Add(resources)
        End If
        ' Label auto-fit measures text through the screen service; a host other than the designer
        ' has not registered it.
        If Not SimpleIoc.Default.IsRegistered(Of IScreenService)() Then SimpleIoc.Default.Register(Of IScreenService, ScreenService)()

    End Sub
    ''' <summary>
    ''' The single loaded drawing; Nothing means closed. Open, Parse and ClearBadge dispose it
    ''' before replacing or dropping it.
    ''' </summary>
    Private m_DVM As DrawingVM = Nothing
    Public Function IsOpen() As Boolean
        Return (m_DVM IsNot Nothing)
    End Function

    Public Sub Open(path As String)
        DispatcherHelper.Initialize()
        If m_DVM IsNot Nothing Then
            ' The previous drawing is disposed before loading starts, so if loading throws, the
            ' control is left closed rather than keeping the old drawing.
            m_DVM.Dispose()
            m_DVM = Nothing
        End If
        m_DVM = DrawingVM.Open(path, False)
        Dim rm As ReadonlyDrawingVM = BridaTor.VM.DrawingBaker.BakeWithDesignerData(m_DVM)
        AI.DataContext = rm
        If Not SimpleIoc.Default.IsRegistered(Of DrawingPrinter) Then
            ' createInstanceImmediately is True, so the printer is built now and its constructor
            ' subscribes to print messages. The container holds the instance, which keeps it
            ' reachable for the messenger. Passing Nothing leaves preview windows without an
            ' owner.
            SimpleIoc.Default.Register(Of DrawingPrinter)(Function() DrawingPrinter.Create(Nothing), True)
        End If

    End Sub

    Public Function Parse(sXML As String, ByRef sErr As String) As Boolean
        Dim bRetVal = False
        DispatcherHelper.Initialize()
        If m_DVM IsNot Nothing Then
            m_DVM.Dispose()
            m_DVM = Nothing
        End If
        m_DVM = DrawingVM.Parse(sXML, False, "")
        Dim rm As ReadonlyDrawingVM = BridaTor.VM.DrawingBaker.BakeWithDesignerData(m_DVM)
        AI.DataContext = rm
        ' The result is True only when DrawingVM.Parse produced a drawing.
        If m_DVM IsNot Nothing Then bRetVal = True
        If Not SimpleIoc.Default.IsRegistered(Of DrawingPrinter) Then
            SimpleIoc.Default.Register(Of DrawingPrinter)(Function() DrawingPrinter.Create(Nothing), True)
        End If
        Return bRetVal
    End Function

    Public Sub ClearBadge()
        ' The display is unbound first and the drawing disposed after; calling this while closed
        ' does nothing.
        If AI.DataContext IsNot Nothing Then
            AI.DataContext = Nothing
        End If
        If m_DVM IsNot Nothing Then
            m_DVM.Dispose()
            m_DVM = Nothing
        End If
    End Sub
    Public Function GetPageSetupInfo() As PrintSettings
        If m_DVM IsNot Nothing Then
            Return m_DVM.PrintSettings
        End If
        Throw New InvalidOperationException("Must call Open() before calling this function.")
    End Function

    Public Function GetBadgeWidth() As Integer
        If m_DVM IsNot Nothing Then
            ' CInt rounds to the nearest integer with ties to even, so a width of 85.5 returns 86
            ' and a width of 86.5 also returns 86.
            Return CInt(m_DVM.Size.Width)
        End If
        Throw New InvalidOperationException("Must call Open() before calling this function.")
    End Function

    Public Function GetBadgeHeight() As Integer
        If m_DVM IsNot Nothing Then
            Return CInt(m_DVM.Size.Height)
        End If
        Throw New InvalidOperationException("Must call Open() before calling this function.")
    End Function
    Public Function GetBadgeXML() As String
        If m_DVM IsNot Nothing Then
            Return DrawingSerializer.ExportToXML(m_DVM, False)
        End If
        Throw New InvalidOperationException("Must call Open() before calling this function.")

    End Function


    Public Function ToBitmap(isFront As Boolean, iDPI As Integer) As System.Drawing.Bitmap
        ' Renders with the drawing's designer data, so no values or row are needed.
        Return ToBitmapInternal(True, Nothing, Nothing, isFront, iDPI)
    End Function

    ''' <summary>
    ''' values fill the placeholders. row, when given, selects matched photos; Nothing renders
    ''' without photos.
    ''' </summary>
    Public Function ToBitmap(values As Dictionary(Of String, String), row As System.Data.DataRow, isFront As Boolean, iDPI As Integer) As System.Drawing.Bitmap
        Return ToBitmapInternal(False, values, row, isFront, iDPI)
    End Function

    Public Function ToBitmap(drv As System.Data.DataRowView, isFront As Boolean, iDPI As Integer) As System.Drawing.Bitmap
        ' General.ToDictionary turns the row view into the placeholder values, and the underlying
        ' DataRow supplies the photos.
        Return ToBitmapInternal(False, General.ToDictionary(drv), drv.Row, isFront, iDPI)
    End Function

    Public Sub ToPrinterDesigner()
        If m_DVM IsNot Nothing Then
            ' When the command cannot run, nothing happens and no error is raised.
            If m_DVM.PrintCommand.CanExecute(Nothing) Then
                m_DVM.PrintCommand.Execute(Nothing)
            End If
        Else
            Throw New InvalidOperationException("Must call Open() before calling this function.")
        End If
    End Sub

    Public Sub ToPrinter(sProvider As String, sConnString As String, sQuery As String)
        If m_DVM IsNot Nothing Then
            ' Both the drawing and the data source get RaiseExceptionOnError, the flag that
            ' DrawingPrinter uses to choose throwing over a status message.
            m_DVM.RaiseExceptionOnError = True
            ' IsQuery is set last: switching to query mode loads the rows at once, so Table
            ' holds them when it is read below.
            Dim ds As New DataSource() With {.Drawing = m_DVM,
                                             .RaiseExceptionOnError = True,
                                             .SelectedProvider = sProvider,
                                             .ConnectionString = sConnString,
                                             .Query = sQuery,
                                             .IsQuery = True
                                            }
            If ds.Table IsNot Nothing AndAlso ds.Table.Rows.Count > 0 Then
                ' This cast succeeds only if DataSource builds its table from DataRowSelect rows.
                ' Otherwise InvalidCastException is thrown.
                DirectCast(ds.Table.Rows(0), DataRowSelect).SelectedForPrinting = True 'we assume there is a minimum of 1 rows

                m_DVM.DataSource = ds
                If m_DVM.PrintBatchCommand.CanExecute(Nothing) Then
                    m_DVM.PrintBatchCommand.Execute(Nothing)
                Else
                    ' A command that cannot run becomes an exception here, unlike
                    ' ToPrinterDesigner, which does nothing in that case.
                    Throw New Exception("Cannot Execute Print Command")
                End If
            Else
                ' A query that yields no table or no rows ends here with nothing printed.
                Throw New InvalidOperationException("No data available for printing.")
            End If
        Else
            Throw New InvalidOperationException("Must call Open() before calling this function.")
        End If

    End Sub
    Public Sub ToPrinter(sProvider As String, sConnString As String, sQuery As String, settings As System.Drawing.Printing.PageSettings)
        If m_DVM IsNot Nothing Then
            m_DVM.RaiseExceptionOnError = True
            ' IsQuery is set last: switching to query mode loads the rows at once, so Table
            ' holds them when it is read below.
            Dim ds As New DataSource() With {.Drawing = m_DVM,
                                             .RaiseExceptionOnError = True,
                                             .SelectedProvider = sProvider,
                                             .ConnectionString = sConnString,
                                             .Query = sQuery,
                                             .IsQuery = True
                                            }
            If ds.Table IsNot Nothing AndAlso ds.Table.Rows.Count > 0 Then
                DirectCast(ds.Table.Rows(0), DataRowSelect).SelectedForPrinting = True 'we assume there is a minimum of 1 rows

                m_DVM.DataSource = ds
                If m_DVM.PrintBatchWithConfigCommand.CanExecute(Nothing) Then
                    ' The page settings travel as the command parameter; otherwise this overload
                    ' follows the one above.
                    m_DVM.PrintBatchWithConfigCommand.Execute(settings)
                Else
                    Throw New Exception("Cannot Execute Print Command")
                End If
            Else
                Throw New InvalidOperationException("No data available for printing.")
            End If
        Else
            Throw New InvalidOperationException("Must call Open() before calling this function.")
        End If

    End Sub

    Private Function ToBitmapInternal(useDesignerValues As Boolean, values As Dictionary(Of String, String), row As System.Data.DataRow, isFront As Boolean, iDPI As Integer) As System.Drawing.Bitmap
        If m_DVM IsNot Nothing Then
            Dim rm As ReadonlyDrawingVM
            ' Each call bakes a new read-only model rather than reusing the one bound to the
            ' display, so the bitmap reflects the chosen data source.
            If useDesignerValues Then
                rm = BridaTor.VM.DrawingBaker.BakeWithDesignerData(m_DVM)
            Else
                If row IsNot Nothing Then
                    ' Photos matched to the row come from MatchedPhotos; without a row, the bake
                    ' gets Nothing for photos.
                    rm = BridaTor.VM.DrawingBaker.Bake(m_DVM, values, m_DVM.MatchedPhotos.GetPhotos(row))
                Else
                    rm = BridaTor.VM.DrawingBaker.Bake(m_DVM, values, Nothing)
                End If
            End If

            ' The AlbumItem is never placed in a window, so Measure, Arrange and UpdateLayout run
            ' its layout pass by hand at the drawing's size. Without them, its content would not
            ' be laid out before rendering.
            Dim renderItem As New AlbumItem() With {.DataContext = rm, .IsFront = isFront}
            renderItem.Measure(rm.Size.ToSize)
            renderItem.Arrange(New Rect(rm.Size.ToSize))
            renderItem.UpdateLayout()
            ' iDPI is passed to the render, and the WPF result is converted to a
            ' System.Drawing.Bitmap.
            Return renderItem.ToRenderTargetBitmapWithDPI(iDPI).ToBitmap()
        Else
            Throw New InvalidOperationException("Must call Open() before calling this function.")
        End If
    End Function

    ''' <summary>
    ''' Only barcode data, label text and image sources on the chosen side are scanned; other object
    ''' types are skipped. Placeholders come back in order of appearance with duplicates kept, and
    ''' an empty list means none were found.
    ''' </summary>
    Public Function GetReplaceParameters(front As Boolean) As List(Of String)
        Dim Params As New List(Of String)
        If m_DVM IsNot Nothing Then
            Dim children As System.Collections.ObjectModel.ReadOnlyCollection(Of BridaTor.VM.DrawingObject)
            If front Then
                children = m_DVM.FrontChildren
            Else
                children = m_DVM.BackChildren
            End If
            If children IsNot Nothing AndAlso children.Count > 0 Then
                For Each dobj In children
                    If TypeOf dobj Is BridaTor.VM.Barcode Then
                        Dim b = DirectCast(dobj, BridaTor.VM.Barcode)
                        ' The Contains test skips the regex for values that have no placeholder.
                        If b.Data.Contains("[@") Then
                            Params.AddRange(ExtractVariables(b.Data))
                        End If
                    ElseIf TypeOf dobj Is BridaTor.VM.Label Then
                        Dim l = DirectCast(dobj, BridaTor.VM.Label)
                        If l.Text.Contains("[@") Then
                            Params.AddRange(ExtractVariables(l.Text))
                        End If
                    ElseIf TypeOf dobj Is BridaTor.VM.Image Then
                        Dim i = DirectCast(dobj, BridaTor.VM.Image)
                        If i.Source.Contains("[@") Then
                            Params.AddRange(ExtractVariables(i.Source))
                        End If
                    End If
                Next
            End If
            Return Params
        End If
        Throw New InvalidOperationException("Must call Open() before calling this function.")
    End Function

    Private Function ExtractVariables(value As String) As String()
        ' The pattern needs "[@", at least one character other than ']', and a closing ']', and
        ' the brackets stay in the result. For example, "Dear [@First] [@Last]" gives "[@First]"
        ' and "[@Last]", while "[@]" matches nothing.
        Return (From mm In System.Text.RegularExpressions.Regex.Matches(value, "\[@[^]]+\]",
                     System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                     System.Text.RegularExpressions.RegexOptions.ExplicitCapture).Cast(Of System.Text.RegularExpressions.Match)() Select v = mm.Value).ToArray()
    End Function
End Class
