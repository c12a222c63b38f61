' A layer owns an ordered collection of drawing objects, tells each object which layer holds it,
' and pushes its visibility and lock state down to them. Any change to the children collection is
' reported as a "Children" property change, whether it comes through the methods here or is made
' on the collection directly, so views bound to the layer refresh.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports GalaSoft.MvvmLight

Public Class Layer
    Inherits ObservableObject

#Region " Properties "


    <Browsable(False)>
    <DataMember(Order:=1)>
    Public Property Children() As ObservableCollection(Of VM.DrawingObject)
        Get
            Return mChildren
        End Get
        Set(ByVal value As ObservableCollection(Of VM.DrawingObject))
            ' A collection assigned here (that of an opened or restored drawing) gets the same
            ' CollectionChanged handler as the one created with the layer, and its objects learn
            ' their layer here.
            mChildren = value
            If value IsNot Nothing Then
                For Each d As VM.DrawingObject In value
                    d._Layer = Me
                Next d
                AddHandler value.CollectionChanged, Sub(sender, e) RaisePropertyChanged("Children")
            End If
            RaisePropertyChanged("Children")
        End Set
    End Property
    Private mChildren As ObservableCollection(Of VM.DrawingObject) = New ObservableCollection(Of VM.DrawingObject)

    ''' <summary>
    ''' A new Guid is generated for each instance, and there is no setter.
    ''' </summary>
    Private _ID As Guid = Guid.NewGuid()
    Public ReadOnly Property ID As Guid
        Get
            Return _ID
        End Get
    End Property

    Private _Name As String = ""
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            [Set](_Name, value)
        End Set
    End Property

    Private _IsFront As Boolean = True
    Public Property IsFront As Boolean
        Get
            Return _IsFront
        End Get
        Set(ByVal value As Boolean)
            [Set](_IsFront, value)
        End Set
    End Property

    Private _IsVisible As Boolean = True
    Public Property IsVisible As Boolean
        Get
            Return _IsVisible
        End Get
        Set(ByVal value As Boolean)
            [Set](_IsVisible, value)
            ' The layer's own flag is set first, then each current child's; objects added later
            ' keep their own setting.
            For Each d As VM.DrawingObject In mChildren
                d.IsVisible = value
            Next d
        End Set
    End Property

    Private _IsLocked As Boolean = False
    Public Property IsLocked As Boolean
        Get
            Return _IsLocked
        End Get
        Set(ByVal value As Boolean)
            [Set](_IsLocked, value)
            ' Same propagation as IsVisible, applied to locking.
            For Each d As VM.DrawingObject In mChildren
                d.IsLocked = value
            Next d
        End Set
    End Property

    Private _ZOrder As Int16 = 0
    Public Property ZOrder As Int16
        Get
            Return _ZOrder
        End Get
        Set(ByVal value As Int16)
            [Set](_ZOrder, value)
        End Set
    End Property
#End Region


#Region " Constructors/Initialization "


    Public Sub New()
        MyBase.New()
        ' Covers adds, removes and clears that any code makes on the default collection.
        AddHandler mChildren.CollectionChanged,
            Sub(sender, e)
                RaisePropertyChanged("Children")
            End Sub
    End Sub


#End Region


#Region " Public methods "


    Public Sub AddDrawingObject(ByVal d As DrawingObject)
        ' The layer reference is set before Add, so CollectionChanged listeners already see it.
        d._Layer = Me
        mChildren.Add(d)
        ' Evaluated after Add, so the count is at least 1 and the maximum includes the new object
        ' itself, which lands one above the highest. For example, with children at 0 and 2 and a
        ' new object at 0, the new object gets 3. Listeners notified during Add still see its old
        ' ZOrder.
        d.ZOrder = If(mChildren.Count > 0, mChildren.Max(Function(o) o.ZOrder) + 1, 0)
        RaisePropertyChanged("Children")
    End Sub


    Public Sub RemoveDrawingObject(ByVal d As DrawingObject)
        ' The removed object's layer reference is left as it was.
        mChildren.Remove(d)
        RaisePropertyChanged("Children")
    End Sub

    Public Sub ClearDrawingObjects()
        mChildren.Clear()
        RaisePropertyChanged("Children")
    End Sub

#End Region


End Class
