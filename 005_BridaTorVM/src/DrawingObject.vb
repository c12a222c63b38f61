' Base type for items placed on a drawing. It holds their shared observable state and the logic
' that merges data into copies of them. Setters go through the base Set helper so that changes are
' announced by property name. A layer assigns _Layer, and GlobalZOrder combines that layer's order
' with the object's own. Baking clones the object and then fills bound properties from a data row
' or a name-value dictionary, preferring ExpressionBindings over variable replacement. Subclasses
' override Bake and GetVariables to add their own properties on top of these.
Imports System.Data
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Public MustInherit Class DrawingObject
    Inherits MoreObservableObject
    Implements ISelectable
    Implements IGroupable
    Implements ICloneable

#Region "DrawingObject Properties and Methods"

#Region "Properties"
    Private _Name As String = ""
    <ParenthesizePropertyName(True)>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(_Name, value, propertyName:="Name")
        End Set
    End Property

    <Browsable(False)>
    Public MustOverride Property Location() As PointClass

    Public MustOverride Property Size() As SizeClass

    Public MustOverride Property PivotX() As Double

    Public MustOverride Property PivotY() As Double

    Public MustOverride Property LastPivot() As PointClass

    ''' <summary>
    ''' The layer whose Children hold the object; the layer sets it.
    ''' </summary>
    Friend _Layer As Layer = Nothing

    ''' <summary>
    ''' True while a user move or resize is in progress. It changes only through
    ''' SetIsUserTransforming, which keeps the notifications around it paired.
    ''' </summary>
    Protected _IsUserTransforming As Boolean = False
    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property IsUserTransforming() As Boolean
        Get
            Return _IsUserTransforming
        End Get
    End Property

    ''' <summary>
    ''' Brackets one translate or scale gesture with a single PropertyChanging at its start and a
    ''' single PropertyChanged at its end, for Location or Size respectively. A call that doesn't
    ''' change the flag does nothing, and other modes only toggle the flag. The flag is still False
    ''' when Changing is raised and is already False again when Changed is raised, so handlers see
    ''' False both times.
    ''' </summary>
    Public Overridable Sub SetIsUserTransforming(ByVal transformOperation As ManipulationModes, ByVal value As Boolean)
        If (_IsUserTransforming <> value) Then
            If _IsUserTransforming = False AndAlso value = True Then
                ' we're starting an operation here
                If transformOperation = ManipulationModes.Translate Then
                    RaisePropertyChanging("Location")
                ElseIf transformOperation = ManipulationModes.Scale Then
                    RaisePropertyChanging("Size")
                End If

                _IsUserTransforming = value
                Return
            End If

            If _IsUserTransforming = True AndAlso value = False Then
                ' we just finished the operation
                _IsUserTransforming = value

                If transformOperation = ManipulationModes.Translate Then
                    RaisePropertyChanged("Location")
                ElseIf transformOperation = ManipulationModes.Scale Then
                    RaisePropertyChanged("Size")
                End If
            End If
        End If
    End Sub

    Private _Opacity As Double = 1
    Public Property Opacity() As Double
        Get
            Return _Opacity
        End Get
        Set(ByVal value As Double)
            MyBase.Set(Of Double)(_Opacity, value, "Opacity")
        End Set
    End Property

    Private _ZOrder As Short = 0
    <Browsable(False)>
    Public Property ZOrder() As Short
        Get
            Return _ZOrder
        End Get
        Set(ByVal value As Short)
            ' GlobalZOrder is derived from ZOrder, so its change is announced around the ZOrder
            ' change.
            RaisePropertyChanging("GlobalZOrder")

            MyBase.Set(Of Short)(_ZOrder, value, "ZOrder")

            RaisePropertyChanged("GlobalZOrder")
        End Set
    End Property

    ''' <summary>
    ''' The layer's order fills the upper 16 bits and the object's own order the lower bits, so
    ''' layer order outweighs object order. Example: layer 2 and object 5 give 2 &lt;&lt; 16 =
    ''' 131072, Or 5 = 131077. With no layer, the object's own order is returned.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public ReadOnly Property GlobalZOrder As Integer
        Get
            If _Layer IsNot Nothing Then
                Return (CInt(_Layer.ZOrder) << 16) Or _ZOrder
            Else
                Return _ZOrder
            End If
        End Get
    End Property

    Private _IsGroup As Boolean = False
    <Browsable(False)>
    Public Property IsGroup() As Boolean Implements IGroupable.IsGroup
        Get
            Return _IsGroup
        End Get
        Set(ByVal value As Boolean)
            MyBase.Set(Of Boolean)(_IsGroup, value, "IsGroup")
        End Set
    End Property

    Private _ParentID As Object = Nothing
    <Browsable(False)>
    Public Property ParentID() As Object Implements IGroupable.ParentID
        Get
            Return _ParentID
        End Get
        Set(ByVal value As Object)
            MyBase.Set(Of Object)(_ParentID, value, "ParentID")
        End Set
    End Property

    Private _IsSelected As Boolean = False
    <Browsable(False)>
    Public Property IsSelected() As Boolean Implements ISelectable.IsSelected
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            MyBase.Set(Of Boolean)(_IsSelected, value, "IsSelected")
        End Set
    End Property

    Private _IsVisible As Boolean = True
    <Browsable(False)>
    Public Property IsVisible() As Boolean
        Get
            Return _IsVisible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Set(Of Boolean)(_IsVisible, value, "IsVisible")
        End Set
    End Property

    Private _IsLocked As Boolean = False
    <Browsable(False)>
    Public Property IsLocked() As Boolean
        Get
            Return _IsLocked
        End Get
        Set(ByVal value As Boolean)
            MyBase.Set(Of Boolean)(_IsLocked, value, "IsLocked")

            ' Locking also deselects the object; unlocking leaves the selection as it is.
            If (_IsLocked) Then
                Me.IsSelected = False
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Dictionary of variables bound to any given DrawingObject property
    ''' </summary>
    ''' <value>
    ''' Name    - Name of the bound property
    ''' Value   - Expression assigned to the property
    ''' </value>
    Private _ExpressionBindings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keys are property names such as IsVisible or Source, and Bake, BakeInternal and GetVariables
    ''' look values up here. The setter swaps the whole dictionary without raising a change
    ''' notification.
    ''' </summary>
    Public Property ExpressionBindings() As Dictionary(Of String, String)
        Get
            Return _ExpressionBindings
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _ExpressionBindings = value
        End Set
    End Property

    Private _MinWidth As Integer
    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overridable Property MinWidth() As Integer
        Get
            Return _MinWidth
        End Get
        Set(ByVal value As Integer)
            _MinWidth = value
        End Set
    End Property

    Private _MinHeight As Integer
    <Browsable(False)>
    <XmlIgnore>
    <IgnoreDataMember>
    Public Overridable Property MinHeight() As Integer
        Get
            Return _MinHeight
        End Get
        Set(ByVal value As Integer)
            _MinHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Every object starts with a minimum size of 10 by 10, read through the overridable MinWidth
    ''' and MinHeight.
    ''' </summary>
    Protected Sub New()
        MinWidth = 10
        MinHeight = 10
    End Sub

    <XmlIgnore>
    <IgnoreDataMember>
    Public MustOverride ReadOnly Property Type() As String

    <XmlIgnore>
    <IgnoreDataMember>
    Public MustOverride Property Category() As String

    ''' <summary>
    ''' MemberwiseClone copies field references, so the copy starts with this object's event
    ''' subscribers. Each delegate in this object's invocation list is removed from the copy, so
    ''' listeners of the original are not told about the copy's changes.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Dim Copy As DrawingObject = DirectCast(MemberwiseClone(), DrawingObject)

        If (PropertyChangedHandler IsNot Nothing) Then
            For Each del As [Delegate] In Me.PropertyChangedHandler.GetInvocationList()
                RemoveHandler Copy.PropertyChanged, DirectCast(del, PropertyChangedEventHandler)
            Next
        End If
        ' The copy's expression bindings are its own.
        Copy._ExpressionBindings = New Dictionary(Of String, String)(_ExpressionBindings)

        Return Copy
    End Function

    ''' <summary>
    ''' A copy that shares nothing with this object: it goes through the drawing serializer and
    ''' back, so brushes, sizes and bindings are new instances.
    ''' </summary>
    Public Function DeepCopy() As DrawingObject
        Return DrawingSerializer.ImportObjectsFromXML(DrawingSerializer.ExportToXML(New List(Of DrawingObject) From {Me}))(0)
    End Function

    ''' <summary>
    ''' Without data, baking is a plain clone; subclasses override this to adjust the copy.
    ''' </summary>
    Public Overridable Function Bake() As DrawingObject
        Return DirectCast(Me.Clone(), DrawingObject)
    End Function

    ''' <summary>
    ''' Turns the row into a name-value dictionary and then resolves IsVisible. It uses a binding
    ''' expression if one exists, and otherwise the current True/False text with variables replaced.
    ''' A result that doesn't parse as a Boolean leaves the cloned value unchanged.
    ''' </summary>
    Public Overridable Function Bake(ByVal drv As DataRowView) As DrawingObject
        Dim bo As DrawingObject = DirectCast(Me.Clone(), DrawingObject)
        Dim b As Boolean

        If Boolean.TryParse(BakeInternal("IsVisible", Me.IsVisible.ToString(), General.ToDictionary(drv)), b) Then
            bo.IsVisible = b
        End If

        Return bo
    End Function

    ''' <summary>
    ''' Unlike the row overload, this touches IsVisible only when a binding exists. Otherwise the
    ''' clone keeps this object's value.
    ''' </summary>
    Public Overridable Function Bake(ByVal values As Dictionary(Of String, String)) As DrawingObject
        Dim bo As DrawingObject = DirectCast(Me.Clone(), DrawingObject)
        Dim b As Boolean

        If Me.ExpressionBindings.ContainsKey("IsVisible") AndAlso Boolean.TryParse(ExpressionEvaluator.EvaluateExpression(Me.ExpressionBindings("IsVisible"), values), b) Then
            bo.IsVisible = b
        End If

        Return bo
    End Function

    ''' <summary>
    ''' A binding expression for propName takes precedence over the property's own value. Without a
    ''' binding, variables inside the current value are replaced from values. So when Source has a
    ''' binding, the text of Source itself is ignored.
    ''' </summary>
    Protected Function BakeInternal(ByVal propName As String, ByVal propValue As String, ByVal values As Dictionary(Of String, String)) As String
        Dim s As String

        If Me.ExpressionBindings.ContainsKey(propName) Then
            s = ExpressionEvaluator.EvaluateExpression(Me.ExpressionBindings(propName), values)
        Else
            s = ExpressionEvaluator.ReplaceVariables(propValue, values, False)
        End If

        Return s
    End Function

    ''' <summary>
    ''' Returns the variables of an IsVisible binding, or an empty array; subclasses append their
    ''' own.
    ''' </summary>
    Public Overridable Function GetVariables() As String()
        Dim ev As String() = New String(-1) {}

        If Me.ExpressionBindings.ContainsKey("IsVisible") Then
            ev = ExpressionEvaluator.GetVariables(Me.ExpressionBindings("IsVisible"))
        End If

        Return ev
    End Function

#End Region

End Class
