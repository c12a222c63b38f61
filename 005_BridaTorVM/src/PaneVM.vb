Imports GalaSoft.MvvmLight

''' <summary>
''' A dockable pane: a drawing document or a tool window.
''' </summary>
Public Class PaneVM
    Inherits ViewModelBase

    ''' <summary>
    ''' Starts as "" rather than Nothing, so a pane whose title is never set still reads as an empty
    ''' string.
    ''' </summary>
    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            ' MvvmLight's Set stores the value and raises PropertyChanged only when it differs;
            ' the name is passed explicitly, so it must be kept in step if the property is
            ' renamed.
            [Set](Of String)(_Title, value, propertyName:="Title")
        End Set
    End Property

    Private _ContentId As String = ""
    Public Property ContentId As String
        Get
            Return _ContentId
        End Get
        Set(value As String)
            ' Tool panes such as ExplorerVM and PageSetupVM set this to their ToolContentId
            ' constant in their constructors.
            [Set](Of String)(_ContentId, value, propertyName:="ContentId")
        End Set
    End Property

    ''' <summary>
    ''' A new pane starts out shown.
    ''' </summary>
    Private _IsVisible As Boolean = True
    Public Property IsVisible As Boolean
        Get
            Return _IsVisible
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_IsVisible, value, propertyName:="IsVisible")
        End Set
    End Property

    Private _IsActive As Boolean = False
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_IsActive, value, propertyName:="IsActive")
        End Set
    End Property

    Private _IsSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_IsSelected, value, propertyName:="IsSelected")
        End Set
    End Property
End Class
