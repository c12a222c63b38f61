' Holds a single value in an observable object that can be shared by reference. Every assignment
' raises PropertyChanged, even when the value does not change.
Imports GalaSoft.MvvmLight

Public Class ValueByRef(Of T)
    Inherits ObservableObject

    Public Sub New(v As T)
        _Value = v
    End Sub

    Public Sub New()

    End Sub
    Private _Value As T
    Public Property Value As T
        Get
            Return _Value
        End Get
        Set(value As T)
            _Value = value
            RaisePropertyChanged("Value")
        End Set
    End Property
End Class
