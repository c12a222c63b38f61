' Describes how copies of one item are laid out on a printed page: a grid of Rows by Columns cells
' inside the page margins. From the page size, the margins and DrawingSize it derives the
' horizontal and vertical gaps between cells and the top-left point of every cell. Each stored
' setting announces the derived properties that depend on it, and changes to the width or height
' of DrawingSize are forwarded the same way. Stored settings are DataMembers, and the derived ones
' are excluded from both data-contract and XML serialization. DrawingSize is not a DataMember, so
' it is not saved with the other settings.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Windows

<DataContract>
Public Class PrintSettings
    Implements INotifyPropertyChanged
    Implements IEquatable(Of PrintSettings)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub RaisePropertyChanged(ByVal prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub


    ''' <summary>
    ''' Rows and Columns define the grid. Their setters store any value and always announce the
    ''' spacing and positions that depend on them.
    ''' </summary>
    Private _Rows As Integer = 1
    <DataMember>
    Public Property Rows As Integer
        Get
            Return Me._Rows
        End Get
        Set(ByVal value As Integer)
            Me._Rows = value
            RaisePropertyChanged("Rows")
            RaisePropertyChanged("SpacingV")
            RaisePropertyChanged("Items")
        End Set
    End Property
    Private _Columns As Integer = 1
    <DataMember>
    Public Property Columns As Integer
        Get
            Return Me._Columns
        End Get
        Set(ByVal value As Integer)
            Me._Columns = value
            RaisePropertyChanged("Columns")
            RaisePropertyChanged("SpacingH")
            RaisePropertyChanged("Items")
        End Set
    End Property

    ''' <summary>
    ''' Default page size, in the same units as DrawingSize; IsLandscape swaps these two values.
    ''' </summary>
    Private _PageWidth As Double = 323.52755
    <DataMember>
    Public Property PageWidth As Double
        Get
            Return _PageWidth
        End Get
        Set(value As Double)
            _PageWidth = value
            RaisePropertyChanged("PageWidth")
            RaisePropertyChanged("SpacingH")
            RaisePropertyChanged("Items")
        End Set
    End Property
    Private _PageHeight As Double = 204.01889
    <DataMember>
    Public Property PageHeight As Double
        Get
            Return _PageHeight
        End Get
        Set(value As Double)
            _PageHeight = value
            RaisePropertyChanged("PageHeight")
            RaisePropertyChanged("SpacingV")
            RaisePropertyChanged("Items")
        End Set
    End Property

    ''' <summary>
    ''' Must be assigned before spacing or positions are read for a grid of more than one cell,
    ''' since those read its width and height.
    ''' </summary>
    Private _DrawingSize As SizeClass = Nothing
    Public Property DrawingSize As SizeClass
        Get
            Return Me._DrawingSize
        End Get
        Set(ByVal value As SizeClass)
            ' The handler moves from the old object to the new one, so edits to a replaced size no
            ' longer trigger updates here.
            If Me._DrawingSize IsNot Nothing Then RemoveHandler Me._DrawingSize.PropertyChanged, AddressOf DrawingSizeChangeHandler
            Me._DrawingSize = value
            If Me._DrawingSize IsNot Nothing Then AddHandler Me._DrawingSize.PropertyChanged, AddressOf DrawingSizeChangeHandler
        End Set
    End Property
    Public Sub DrawingSizeChangeHandler(ByVal s As Object, ByVal e As PropertyChangedEventArgs)
        ' Only the badge's width and height affect spacing, and the positions that use them.
        If e.PropertyName = "Width" OrElse e.PropertyName = "Height" Then
            RaisePropertyChanged("SpacingH")
            RaisePropertyChanged("SpacingV")
            RaisePropertyChanged("Items")
        End If
    End Sub

    Private _LeftMargin As Double = 0
    <DataMember>
    Public Property LeftMargin As Double
        Get
            Return Me._LeftMargin
        End Get
        Set(ByVal value As Double)
            ' Margin setters announce only on an actual change, unlike Rows, Columns and the page
            ' size.
            If Me._LeftMargin <> value Then
                Me._LeftMargin = value
                RaisePropertyChanged("LeftMargin")
                RaisePropertyChanged("SpacingH")
                RaisePropertyChanged("Margins")
                RaisePropertyChanged("Items")
            End If
        End Set
    End Property
    Private _RightMargin As Double = 0
    <DataMember>
    Public Property RightMargin As Double
        Get
            Return Me._RightMargin
        End Get
        Set(ByVal value As Double)
            If Me._RightMargin <> value Then
                Me._RightMargin = value
                RaisePropertyChanged("RightMargin")
                RaisePropertyChanged("SpacingH")
                RaisePropertyChanged("Margins")
                RaisePropertyChanged("Items")
            End If
        End Set
    End Property
    Private _TopMargin As Double = 0
    <DataMember>
    Public Property TopMargin As Double
        Get
            Return Me._TopMargin
        End Get
        Set(ByVal value As Double)
            If Me._TopMargin <> value Then
                Me._TopMargin = value
                RaisePropertyChanged("TopMargin")
                RaisePropertyChanged("SpacingV")
                RaisePropertyChanged("Margins")
                RaisePropertyChanged("Items")
            End If
        End Set
    End Property
    Private _BottomMargin As Double = 0
    <DataMember>
    Public Property BottomMargin As Double
        Get
            Return Me._BottomMargin
        End Get
        Set(ByVal value As Double)
            If Me._BottomMargin <> value Then
                Me._BottomMargin = value
                RaisePropertyChanged("BottomMargin")
                RaisePropertyChanged("SpacingV")
                RaisePropertyChanged("Margins")
                RaisePropertyChanged("Items")
            End If
        End Set
    End Property
    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property Margins As Thickness
        Get
            ' Thickness takes left, top, right and bottom in that order.
            Return New Thickness(LeftMargin, TopMargin, RightMargin, BottomMargin)
        End Get
    End Property

    Private _IsLandscape As Boolean = False
    <DataMember>
    Public Property IsLandscape As Boolean
        Get
            Return Me._IsLandscape
        End Get
        Set(ByVal value As Boolean)
            ' Width and height are swapped only when the orientation actually changes, so setting
            ' the same value twice keeps one swap.
            If Me._IsLandscape <> value Then
                Me._IsLandscape = value
                Dim tmp = _PageWidth
                _PageWidth = _PageHeight
                _PageHeight = tmp
                RaisePropertyChanged("IsLandscape")
                RaisePropertyChanged("PageWidth")
                RaisePropertyChanged("PageHeight")
                RaisePropertyChanged("SpacingH")
                RaisePropertyChanged("SpacingV")
                RaisePropertyChanged("Items")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Compares margins, page size and orientation; Rows, Columns and DrawingSize take no part.
    ''' </summary>
    Public Overloads Function Equals(other As PrintSettings) As Boolean Implements IEquatable(Of PrintSettings).Equals
        Return _LeftMargin = other._LeftMargin AndAlso
            _RightMargin = other._RightMargin AndAlso
            _TopMargin = other._TopMargin AndAlso
            _BottomMargin = other._BottomMargin AndAlso
            _PageWidth = other._PageWidth AndAlso
            _PageHeight = other._PageHeight AndAlso
            _IsLandscape = other._IsLandscape
    End Function

    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property SpacingH As Single
        Get
            If Columns > 1 Then
                ' Space left after the margins and all columns, shared among Columns - 1 gaps. A
                ' page 323.52755 wide with no margins and 2 columns of width 150 gives 23.52755.
                ' The result is negative when the columns are wider than that space.
                Return CSng(_PageWidth - _LeftMargin - _RightMargin - (_Columns * _DrawingSize.Width)) / (_Columns - 1)
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property SpacingV As Single
        Get
            If Rows > 1 Then
                ' Same rule vertically, using rows and DrawingSize.Height; a single row has no gap
                ' and gives 0.
                Return CSng(_PageHeight - _TopMargin - _BottomMargin - (_Rows * _DrawingSize.Height)) / (_Rows - 1)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read. It maps each 1-based cell number, counted across a row and then down,
    ''' to that cell's top-left corner. Margins are not added, so the points are relative to the
    ''' margins' inner corner.
    ''' </summary>
    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property Items As Dictionary(Of Integer, Point)
        Get
            Dim dic As New Dictionary(Of Integer, Point)
            For i = 0 To (Rows * Columns) - 1
                Dim r As Integer = (i \ Columns)
                Dim c As Integer = (i Mod Columns)
                ' In the SpacingH example, cell 2 of a 2-column grid (i=1, c=1) sits at 1 * (150 +
                ' 23.53) = 173.53.
                Dim left As Double = If(c = 0, 0, (c * (_DrawingSize.Width + SpacingH)))
                Dim top As Double = If(r = 0, 0, (r * (_DrawingSize.Height + SpacingV)))
                dic.Add(i + 1, New Point(left, top))
            Next
            Return dic
        End Get
    End Property
End Class
