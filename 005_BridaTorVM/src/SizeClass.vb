Imports System.ComponentModel

''' <summary>
''' A changeable size that raises change notifications, unlike the System.Windows.Size
''' structure. PrintSettings listens for "Width" and "Height" on the drawing's size.
''' </summary>
Public Class SizeClass : Implements INotifyPropertyChanged, System.IEquatable(Of SizeClass)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each notification names exactly one property, "Width" or "Height", never an empty name, so a
    ''' listener that reacts to both has to check the name it gets.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    Private _Width As Double = 0.0
    Public Property Width As Double
        Get
            Return _Width
        End Get
        Set
            ' Only a changed value notifies, so assigning the current width again is silent. NaN
            ' is never equal to itself in this comparison, so assigning NaN over NaN notifies
            ' every time.
            If _Width <> Value Then
                _Width = Value
                RaisePropertyChanged("Width")
            End If
        End Set
    End Property

    Private _Height As Double = 0.0
    Public Property Height As Double
        Get
            Return _Height
        End Get
        Set
            If _Height <> Value Then
                _Height = Value
                RaisePropertyChanged("Height")
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(w As Double, h As Double)
        Width = w
        Height = h
    End Sub

    ''' <summary>
    ''' A new instance with the same values and no listeners.
    ''' </summary>
    Public Function Clone() As SizeClass
        Return New SizeClass(_Width, _Height)
    End Function

    Public Function ToSize() As System.Windows.Size
        Return New System.Windows.Size(_Width, _Height)
    End Function

    ''' <summary>
    ''' Adds field by field into a new instance and leaves both operands and their listeners
    ''' untouched: (2, 3) + (1, 4) gives (3, 7). A Nothing operand throws NullReferenceException.
    ''' </summary>
    Public Shared Operator +(a As SizeClass, b As SizeClass) As SizeClass
        Return New SizeClass(a._Width + b._Width, a._Height + b._Height)
    End Operator

    Public Overloads Function Equals(other As SizeClass) As Boolean Implements System.IEquatable(Of SizeClass).Equals
        ' The doubles are compared exactly, so a width computed as 0.1 + 0.2 does not equal a
        ' width of 0.3.
        Return other IsNot Nothing AndAlso _Width = other._Width AndAlso _Height = other._Height
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, SizeClass))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The shift keeps swapped sizes apart; without it (1, 2) and (2, 1) would hash alike. The
        ' hash follows the current values, so a size changed while it is a dictionary key can no
        ' longer be found there.
        Return _Width.GetHashCode() Xor (_Height.GetHashCode() << 1)
    End Function

    Public Overrides Function ToString() As String
        ' Interpolation formats with the current culture, so a width of 1.5 may read "1,5, 2"
        ' where the comma is the decimal separator.
        Return $"{_Width}, {_Height}"
    End Function
End Class
