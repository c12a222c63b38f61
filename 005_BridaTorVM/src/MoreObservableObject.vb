' Extends ObservableObject with an INotifyPropertyChanging event. Each [Set] overload raises
' PropertyChanging before handing over to the matching base [Set]. The event fires even when the
' base then finds the value unchanged.
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports GalaSoft.MvvmLight

Public Class MoreObservableObject
    Inherits ObservableObject
    Implements INotifyPropertyChanging

    ''' <summary>
    ''' Shadows hides any inherited member with this name, so handlers attach here.
    ''' </summary>
    Public Shadows Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Protected Sub RaisePropertyChanging(prop As String)
        RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(prop))
    End Sub

    Protected Overloads Function [Set](Of T)(propertyExpression As Expression(Of Func(Of T)), ByRef field As T, newValue As T) As Boolean
        RaisePropertyChanging(GetPropertyName(propertyExpression))
        Return MyBase.[Set](propertyExpression, field, newValue)
    End Function

    Protected Overloads Function [Set](Of T)(propertyName As String, ByRef field As T, newValue As T) As Boolean
        RaisePropertyChanging(propertyName)
        Return MyBase.[Set](propertyName, field, newValue)
    End Function

    ''' <summary>
    ''' When no name is passed, CallerMemberName fills in the calling property's name.
    ''' </summary>
    Protected Overloads Function [Set](Of T)(ByRef field As T, newValue As T, <CallerMemberName()> Optional propertyName As String = Nothing) As Boolean
        RaisePropertyChanging(propertyName)
        Return MyBase.[Set](field, newValue, propertyName)
    End Function
End Class
