' Lays out selected data rows as grids of baked drawings on printed pages, either one page at a
' time through the DocumentPaginator overrides or all at once as a FixedDocument. Both paths bake
' items through GetCurrentPageBakedItems, take gap sizes from ComputeSpacing, and place each item
' with PrintAlbumItem on a margin-inset canvas topped by a transparent overlay. When the drawing
' has back children, each grid page is followed by a back page that repeats the same items with
' mirrored columns and swapped left and right margins. Grid shape, margins and page size come from
' the view model's print settings.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Printing
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports BridaTor.VM

Public Class DrawingPaginator
    Inherits System.Windows.Documents.DocumentPaginator

    ''' <summary>
    ''' View model supplying the data table, print settings, drawing size and back children; it is
    ''' read on every call, so page count and content follow its current state.
    ''' </summary>
    Private _DVM As DrawingVM
    ''' <summary>
    ''' Optional printer capabilities; when Nothing, page content is anchored at 0,0 instead of at
    ''' the imageable-area origin.
    ''' </summary>
    Private _Capabilities As PrintCapabilities
    ''' <summary>
    ''' Size given to every DocumentPage; it stays an empty size until a caller sets PageSize.
    ''' </summary>
    Private _PageSize As Size

    Public Sub New(ByVal dvm As DrawingVM, Optional ByVal pc As PrintCapabilities = Nothing)
        _DVM = dvm
        _Capabilities = pc
    End Sub

    Public Overrides ReadOnly Property IsPageCountValid() As Boolean
        Get
            ' The page count is computed on demand from the selection, so it is reported as
            ' complete.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount() As Integer
        Get
            ' One grid page holds Rows times Columns items; for example, 10 selected rows on a 2
            ' by 2 grid give Ceiling(2.5) = 3 pages.
            Dim gridPageCount% = Math.Ceiling(_DVM.DataSource.Table.SelectedRowsCount / (_DVM.PrintSettings.Rows * _DVM.PrintSettings.Columns))

            ' Back children add a back page after each grid page, so those 3 pages become 6.
            If _DVM.BackChildren.Count > 0 Then
                Return gridPageCount * 2
            Else
                Return gridPageCount
            End If
        End Get
    End Property

    Public Overrides Property PageSize() As System.Windows.Size
        Get
            Return _PageSize
        End Get
        Set(ByVal value As System.Windows.Size)
            _PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source() As System.Windows.Documents.IDocumentPaginatorSource
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function GetPage(ByVal pageNumber As Integer) As System.Windows.Documents.DocumentPage
        ' With back children, even page numbers are fronts and odd ones are the backs of the
        ' preceding front.
        Dim backside As Boolean = _DVM.BackChildren.Count > 0 AndAlso pageNumber Mod 2 = 1
        If _DVM.BackChildren.Count > 0 Then
            ' Maps the document page to its grid page: pages 4 and 5 both become grid page 2, so
            ' the back repeats the front's items.
            If backside Then pageNumber \= 2 Else pageNumber /= 2
        End If

        Dim bakedItems = GetCurrentPageBakedItems(pageNumber)
        Dim spacing = ComputeSpacing()

        Dim cnv As New Canvas
        cnv.IsHitTestVisible = False
        cnv.Margin = _DVM.PrintSettings.Margins
        ' Back pages swap the left and right margins to mirror the front page's layout.
        If backside Then InvertMarginsForBackside(cnv)
        SetCurPageCanvasTopLeft(cnv, _Capabilities)
        AddTransparentOverlay(cnv, _DVM.PrintSettings.PageWidth, _DVM.PrintSettings.PageHeight)
        For i As Integer = 0 To bakedItems.Count - 1
            Dim ai = PrintAlbumItem(bakedItems(i), i, _DVM.PrintSettings.Columns, _DVM.Size.Width, _DVM.Size.Height, spacing.Width, spacing.Height, backside, _Capabilities)
            cnv.Children.Add(ai)
        Next
        ' Layout runs first so each AlbumItem has built its children before the magstripe lookup
        ' below reads them.
        cnv.UpdateLayout()

        For Each child In cnv.Children
            If TypeOf child Is AlbumItem Then
                Dim ai As AlbumItem = child
                ' The magstripe, if there is one, is searched for among the items of the
                ' ItemsControl that is the album item's first child.
                Dim m As Magstripe = CType(ai.Children(0), ItemsControl).Items.OfType(Of Magstripe)().FirstOrDefault
                If m IsNot Nothing Then
                    ' Each track gets a prefix and a trailing question mark, and the visible band
                    ' is hidden; ExportToFixedDocument does not apply this step.
                    m.Track1 = "~1%" + m.Track1 + "?"
                    m.Track2 = "~2;" + m.Track2 + "?"
                    m.Track3 = "~3;" + m.Track3 + "?"
                    m.DisplayBand = False
                End If
                ai.UpdateLayout()

            End If
        Next

        ' A final measure and arrange at unconstrained size gives the canvas the size its children
        ' need before it goes into the DocumentPage.
        cnv.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        cnv.Arrange(New Rect(New Point(0, 0), cnv.DesiredSize))
        cnv.UpdateLayout()

        ' The page, bleed and content boxes all use PageSize.
        Dim R As New Rect(_PageSize)
        Return New System.Windows.Documents.DocumentPage(cnv, _PageSize, R, R)

    End Function

    Private Sub SetCurPageCanvasTopLeft(ByVal cnv As Canvas, ByVal pc As Printing.PrintCapabilities)
        ' Without capabilities, the canvas is placed at the page's top-left corner.
        If pc Is Nothing Then
            FixedPage.SetLeft(cnv, 0)
            FixedPage.SetTop(cnv, 0)
            Exit Sub
        End If

        ' Otherwise the canvas starts at the imageable-area origin reported by the printer.
        FixedPage.SetLeft(cnv, pc.PageImageableArea.OriginWidth)
        FixedPage.SetTop(cnv, pc.PageImageableArea.OriginHeight)
    End Sub

    ''' <summary>
    ''' Bakes one view model per selected row: Nothing means all rows, and a page number means only
    ''' that grid page's slice.
    ''' </summary>
    Private Function GetCurrentPageBakedItems(ByVal pageNumber As Nullable(Of Integer)) As List(Of ReadonlyDrawingVM)
        Dim result As New List(Of ReadonlyDrawingVM)

        Dim selRows = _DVM.DataSource.Table.SelectedRows.ToList
        If selRows IsNot Nothing Then
            ' With 2 rows and 3 columns, page 1 spans indices 6 to 11, cut off at Count - 1; a
            ' page past the end gives an empty list.
            Dim firstItemIndex As Integer = If(pageNumber Is Nothing, 0, pageNumber.Value * (_DVM.PrintSettings.Rows * _DVM.PrintSettings.Columns))
            Dim lastItemIndex As Integer = If(pageNumber Is Nothing, selRows.Count - 1, Math.Min(selRows.Count - 1, firstItemIndex + (_DVM.PrintSettings.Rows * _DVM.PrintSettings.Columns) - 1))

            For i As Integer = firstItemIndex To lastItemIndex
                ' Each row is baked together with the photos matched to it.
                result.Add(DrawingBaker.Bake(_DVM, selRows(i), _DVM.MatchedPhotos.GetPhotos(selRows(i))))

            Next
        End If

        Return result
    End Function

    Public Function ExportToFixedDocument(ByVal designerVersion As Boolean, Optional ByVal pc As PrintCapabilities = Nothing) As System.Windows.Documents.FixedDocument
        Dim result As New System.Windows.Documents.FixedDocument
        result.DocumentPaginator.PageSize = New Size(_DVM.PrintSettings.PageWidth, _DVM.PrintSettings.PageHeight)

        ' Designer version: a single drawing baked with its designer data, on one front page plus
        ' a back page when the baked item has back children.
        If designerVersion Then
            Dim bi = DrawingBaker.BakeWithDesignerData(_DVM)

            Dim fp As New FixedPage
            fp.IsHitTestVisible = False
            fp.Width = result.DocumentPaginator.PageSize.Width
            fp.Height = result.DocumentPaginator.PageSize.Height
            Dim ai As New AlbumItem With {.DataContext = bi}
            fp.Children.Add(ai)
            Dim pageContent = New PageContent With {.IsHitTestVisible = False, .Child = fp}

            AddTransparentOverlay(ai, ai.Width, ai.Height)
            result.Pages.Add(pageContent)

            If bi.BackChildren.Count > 0 Then
                fp = New FixedPage
                fp.IsHitTestVisible = False
                fp.Width = result.DocumentPaginator.PageSize.Width
                fp.Height = result.DocumentPaginator.PageSize.Height
                ai = New AlbumItem With {.IsFront = False, .DataContext = bi}
                fp.Children.Add(ai)
                pageContent = New PageContent With {.IsHitTestVisible = False, .Child = fp}

                AddTransparentOverlay(ai, ai.Width, ai.Height)
                result.Pages.Add(pageContent)
            End If
        Else
            ' Print version: every selected row is filled into pages slot by slot.
            Dim bakedItems = GetCurrentPageBakedItems(Nothing)
            Dim spacing = ComputeSpacing()
            ' pageIndex is the page being filled; slotIndex is the slot on that page.
            Dim pageIndex = -1, slotIndex = 0
            Dim isBackside As Boolean

            Dim cnv As Canvas = Nothing

            For i As Integer = 0 To bakedItems.Count - 1
                ' Slot 0 opens a new page with its own canvas and FixedPage; the page is a back
                ' page when back children exist and the page index is odd.
                If slotIndex = 0 Then
                    pageIndex += 1

                    isBackside = _DVM.BackChildren.Count > 0 AndAlso pageIndex Mod 2 = 1

                    cnv = New Canvas
                    cnv.IsHitTestVisible = False
                    cnv.Margin = _DVM.PrintSettings.Margins
                    If isBackside Then InvertMarginsForBackside(cnv)
                    Dim fp As New FixedPage
                    fp.IsHitTestVisible = False
                    fp.Width = _DVM.PrintSettings.PageWidth
                    fp.Height = _DVM.PrintSettings.PageHeight
                    fp.Children.Add(cnv)

                    SetCurPageCanvasTopLeft(cnv, pc)

                    AddTransparentOverlay(cnv, fp.Width, fp.Height)

                    Dim pageContent = New PageContent With {.IsHitTestVisible = False, .Child = fp}

                    result.Pages.Add(pageContent)
                End If

                Dim ai = PrintAlbumItem(bakedItems(i), slotIndex, _DVM.PrintSettings.Columns, _DVM.Size.Width, _DVM.Size.Height, spacing.Width, spacing.Height, isBackside, pc)
                cnv.Children.Add(ai)

                slotIndex += 1
                ' A page closes when its slots are full or the last item has been placed; an empty
                ' grid counts as one slot per page.
                If slotIndex = If(_DVM.PrintSettings.Rows * _DVM.PrintSettings.Columns = 0, 1, _DVM.PrintSettings.Rows * _DVM.PrintSettings.Columns) OrElse i = bakedItems.Count - 1 Then
                    ' After a front page, i steps back by the number of slots used, so the same
                    ' items are laid out again on the next back page. For example, 5 items with 4
                    ' slots and back children give pages 0 and 1 holding items 0 to 3, then pages
                    ' 2 and 3 holding item 4, which matches PageCount.
                    If _DVM.BackChildren.Count > 0 AndAlso pageIndex Mod 2 = 0 Then i -= slotIndex
                    slotIndex = 0

                End If
            Next

        End If

        Return result
    End Function

    ''' <summary>
    ''' Swaps the left and right margins; together with the column mirroring in PrintAlbumItem, this
    ''' makes back pages mirror the front layout.
    ''' </summary>
    Private Sub InvertMarginsForBackside(ByVal cnv As Canvas)
        Dim m As Thickness = _DVM.PrintSettings.Margins
        cnv.Margin = New Thickness(m.Right, m.Top, m.Left, m.Bottom)
    End Sub

    ''' <summary>
    ''' The gap is the printable width or height left after the items, shared among the gaps; for
    ''' example, width 800 with margins of 50 each and 3 columns of 200 gives (700 - 600) / 2 = 50.
    ''' A single row or column gets no gap, and the gap is negative when the items don't fit.
    ''' </summary>
    Private Function ComputeSpacing() As SizeClass
        Dim SpacingH As Double = 0, SpacingV As Double = 0
        With _DVM.PrintSettings
            If .Columns > 1 Then
                SpacingH = ((.PageWidth - .LeftMargin - .RightMargin) - (.Columns * _DVM.Size.Width)) / (.Columns - 1)
            Else
                SpacingH = 0
            End If
            If .Rows > 1 Then
                SpacingV = ((.PageHeight - .TopMargin - .BottomMargin) - (.Rows * _DVM.Size.Height)) / (.Rows - 1)
            Else
                SpacingV = 0
            End If
        End With

        Return New SizeClass(SpacingH, SpacingV)

    End Function

    ''' <summary>
    ''' Places one baked item in its grid slot; slot 3 with 3 columns is row 1, column 0, and on a
    ''' back page the same slot mirrors to column 3 - 0 - 1 = 2.
    ''' </summary>
    Private Function PrintAlbumItem(ByVal rodvm As ReadonlyDrawingVM, ByVal slotIndex As Integer, ByVal columns As Integer, ByVal drawingWidth As Double, ByVal drawingHeight As Double, ByVal SpacingH As Double, ByVal SpacingV As Double, ByVal IsBackside As Boolean, ByVal pc As PrintCapabilities) As AlbumItem

        Dim ai As New AlbumItem
        Dim iItemRow% = slotIndex \ If(columns = 0, 1, columns)
        Dim iItemColumn% = slotIndex Mod If(columns = 0, 1, columns)
        If IsBackside Then
            iItemColumn = columns - iItemColumn - 1
            ai.IsFront = False
        End If
        Dim ItemLeft = iItemColumn * (drawingWidth + SpacingH)
        Dim ItemTop = iItemRow * (drawingHeight + SpacingV)
        ai.DataContext = rodvm
        Canvas.SetLeft(ai, ItemLeft)
        Canvas.SetTop(ai, ItemTop)
        ' The item is measured and arranged at unconstrained size so it has its own size before
        ' the canvas lays it out.
        ai.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        ai.Arrange(New Rect(New Point(0, 0), ai.DesiredSize))
        Return ai
    End Function

    ''' <summary>
    ''' Adds a transparent rectangle of the given size through IAddChild, so it works on a canvas or
    ''' an album item, with a z-index high enough to stack above the other children.
    ''' </summary>
    Private Sub AddTransparentOverlay(container As System.Windows.Markup.IAddChild, W As Double, H As Double)
        Dim overlay As New Shapes.Rectangle With {.Width = W, .Height = H, .Fill = Brushes.Transparent, .IsHitTestVisible = True}
        overlay.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        overlay.Arrange(New Rect(New Point(0, 0), overlay.DesiredSize))
        container.AddChild(overlay)
        Panel.SetZIndex(overlay, 10000000)
    End Sub
End Class
