' Represents a magnetic-stripe drawing object: a rectangular object with three track texts and two
' display flags. Each setter goes through the inherited [Set], which receives the property name.
' Baking starts from the base class's baked copy and then replaces each track with BakeInternal's
' result for this object's own track text. GetVariables gathers the variable names that the base
' reports, plus those found in the three track texts and in any expression bindings for them.
' Clone strips this object's change subscribers from the copy.
Imports GalaSoft.MvvmLight
Imports System.ComponentModel

Public Class Magstripe
    Inherits RectangularObject

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Type As String
        Get
            Return "Magstripe"
        End Get
    End Property

    ''' <summary>
    ''' Category is fixed for this type.
    ''' </summary>
    Public Overrides Property Category As String
        Get
            Return "Drawing Objects"
        End Get
        Set(value As String)
            ' Any assignment throws, including assigning the same value.
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

    Private _Track1 As String = ""
    <DisplayName("Track 1 Data")>
    Public Property Track1 As String
        Get
            Return _Track1
        End Get
        Set(value As String)
            ' The property name is passed explicitly to [Set] for the change notification.
            [Set](Of String)(_Track1, value, propertyName:="Track1")
        End Set
    End Property

    Private _Track2 As String = ""
    <DisplayName("Track 2 Data")>
    Public Property Track2 As String
        Get
            Return _Track2
        End Get
        Set(value As String)
            [Set](Of String)(_Track2, value, propertyName:="Track2")
        End Set
    End Property

    Private _Track3 As String = ""
    <DisplayName("Track 3 Data")>
    Public Property Track3 As String
        Get
            Return _Track3
        End Get
        Set(value As String)
            [Set](Of String)(_Track3, value, propertyName:="Track3")
        End Set
    End Property

    Private _DisplayTrackData As Boolean = True
    <DisplayName("Display Track Data")>
    Public Property DisplayTrackData As Boolean
        Get
            Return _DisplayTrackData
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_DisplayTrackData, value, "DisplayTrackData")
        End Set
    End Property

    Private _DisplayBand As Boolean = True
    <DisplayName("Display Track Data")>
    Public Property DisplayBand As Boolean
        Get
            Return _DisplayBand
        End Get
        Set(value As Boolean)
            [Set](Of Boolean)(_DisplayBand, value, "DisplayBand")
        End Set
    End Property

    ''' <summary>
    ''' Each handler subscribed to this object's PropertyChanged is removed from the copy. Changes
    ''' made to the copy therefore reach none of the original's subscribers.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim mag As Magstripe = DirectCast(MyBase.Clone(), Magstripe)
        If PropertyChangedHandler IsNot Nothing Then
            For Each handler As [Delegate] In PropertyChangedHandler.GetInvocationList()
                RemoveHandler mag.PropertyChanged, DirectCast(handler, PropertyChangedEventHandler)
            Next
        End If
        Return mag
    End Function

    ''' <summary>
    ''' There is no data to apply, so the base result is returned unchanged.
    ''' </summary>
    Public Overrides Function Bake() As DrawingObject
        Return MyBase.Bake()
    End Function

    ''' <summary>
    ''' The row view is converted to a dictionary once per track. The tracks then bake exactly as in
    ''' the dictionary overload.
    ''' </summary>
    Public Overrides Function Bake(drv As DataRowView) As DrawingObject
        Dim mag = DirectCast(MyBase.Bake(drv), Magstripe)
        ' The source text comes from this object rather than from the copy, and is passed with its
        ' property name so BakeInternal can key on it.
        mag.Track1 = BakeInternal("Track1", Track1, General.ToDictionary(drv))
        mag.Track2 = BakeInternal("Track2", Track2, General.ToDictionary(drv))
        mag.Track3 = BakeInternal("Track3", Track3, General.ToDictionary(drv))
        Return mag
    End Function

    Public Overrides Function Bake(values As Dictionary(Of String, String)) As DrawingObject
        Dim mag = DirectCast(MyBase.Bake(values), Magstripe)
        mag.Track1 = BakeInternal("Track1", Track1, values)
        mag.Track2 = BakeInternal("Track2", Track2, values)
        mag.Track3 = BakeInternal("Track3", Track3, values)
        Return mag
    End Function

    ''' <summary>
    ''' Concat keeps duplicates, so a name used in both Track1 and Track2 appears twice in the
    ''' result.
    ''' </summary>
    Public Overrides Function GetVariables() As String()
        Dim baseVars = MyBase.GetVariables()
        Dim track1Vars = ExpressionEvaluator.GetVariables(Track1)
        Dim track2Vars = ExpressionEvaluator.GetVariables(Track2)
        Dim track3Vars = ExpressionEvaluator.GetVariables(Track3)
        ' A track with no expression binding contributes an empty array.
        Dim track1BindingVars = New String() {}
        If ExpressionBindings.ContainsKey("Track1") Then
            track1BindingVars = ExpressionEvaluator.GetVariables(ExpressionBindings("Track1"))
        End If

        Dim track2BindingVars = New String() {}
        If ExpressionBindings.ContainsKey("Track2") Then
            track2BindingVars = ExpressionEvaluator.GetVariables(ExpressionBindings("Track2"))
        End If

        Dim track3BindingVars = New String() {}
        If ExpressionBindings.ContainsKey("Track3") Then
            track3BindingVars = ExpressionEvaluator.GetVariables(ExpressionBindings("Track3"))
        End If
        Dim combinedVars = baseVars.Concat(track1Vars).Concat(track2Vars).Concat(track3Vars).Concat(track1BindingVars).Concat(track2BindingVars).Concat(track3BindingVars)
        Return combinedVars.ToArray()
    End Function
End Class
