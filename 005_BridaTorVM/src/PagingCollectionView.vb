' Shows one page of a DataView through a CollectionView. CurrentPage is 1-based, and setting it
' raises a change notification and refreshes the view. Count and GetItemAt translate page-relative
' positions into DataView rows. PageCount rounds up, so a partial last page still counts as a
' page.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Data

Public Class PagingCollectionView
    Inherits CollectionView
    Private ReadOnly _innerList As DataView
    Private _currentPage As Integer = 1
    Private _ItemsPerPage As Integer

    Public Sub New(ByVal innerList As DataView, itemsPerPage As Integer)
        MyBase.New(innerList)
        _innerList = innerList
        _ItemsPerPage = itemsPerPage
        ' _currentPage is already 1 at this point, so this assignment raises no notification and
        ' causes no refresh.
        CurrentPage = 1
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            If _innerList.Count = 0 Then Return 0
            ' Every page before the last one is full. For example, with 23 rows and 10 per page,
            ' pages 1 and 2 report 10 items each.
            If _currentPage < PageCount Then
                Return ItemsPerPage
            End If
            ' On the last page the remainder is used. With 23 rows this gives 3; with 20 rows it
            ' is 0, so the page reports a full 10.
            Dim itemsLeft = _innerList.Count Mod ItemsPerPage
            If itemsLeft = 0 Then
                Return ItemsPerPage
            Else
                Return itemsLeft
            End If
        End Get
    End Property

    Public Property CurrentPage As Integer
        Get
            Return _currentPage
        End Get
        Set(ByVal value As Integer)
            If _currentPage <> value Then
                _currentPage = value
                OnPropertyChanged(New PropertyChangedEventArgs("CurrentPage"))
                Refresh()
            End If
        End Set
    End Property

    Public ReadOnly Property ItemsPerPage As Integer
        Get
            Return _ItemsPerPage
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            ' This is ceiling division: (23 + 10 - 1) \ 10 = 3. An ItemsPerPage of zero throws
            ' DivideByZeroException.
            Return (_innerList.Count + ItemsPerPage - 1) \ ItemsPerPage
        End Get
    End Property

    Private ReadOnly Property EndIndex As Integer
        Get
            Dim end_ = _currentPage * ItemsPerPage - 1
            Return If(end_ <= _innerList.Count, end_, _innerList.Count)
        End Get
    End Property

    Private ReadOnly Property StartIndex As Integer
        Get
            Return (_currentPage - 1) * ItemsPerPage
        End Get
    End Property

    Public Overrides Function GetItemAt(ByVal index As Integer) As Object
        ' The index is folded into the page, so on page 2 with 10 per page, index 3 maps to row
        ' 13. A position past the last row gives Nothing.
        Dim offset = index Mod ItemsPerPage
        If (_innerList.Count > (StartIndex + offset)) Then
            Return _innerList(StartIndex + offset)
        End If
        Return Nothing
    End Function

    Public Sub MoveToNextPage()
        If _currentPage < PageCount Then
            ' The setter already refreshes the view; this call refreshes it again.
            CurrentPage += 1
            Refresh()
        End If
    End Sub

    Public Sub MoveToPreviousPage()
        If _currentPage > 1 Then
            CurrentPage -= 1
        End If
        Refresh()
    End Sub

    ''' <summary>
    ''' Moves to first page.
    ''' </summary>
    Public Sub MoveToFirstPage()
        If _currentPage > 1 Then
            CurrentPage = 1
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Moves to last page.
    ''' </summary>
    Public Sub MoveToLastPage()
        If _currentPage < PageCount Then
            CurrentPage = PageCount
            Refresh()
        End If
    End Sub
End Class
