' Keeps a history of cloneable snapshots with a cursor. Push discards every entry after the cursor
' and appends the new one, while Undo and Redo move the cursor and return the entry it lands on.
' Clone copies the history item by item along with the cursor.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class UndoRedoObservableCollection(Of T As ICloneable)
    Inherits ObservableCollection(Of T)
    Implements ICloneable

    ''' <summary>
    ''' -1 means no entry; the setter rejects any value outside -1 to Count - 1.
    ''' </summary>
    Private _CurrentIndex As Integer = -1
    Public Property CurrentIndex As Integer
        Get
            Return _CurrentIndex
        End Get
        Set(value As Integer)
            If value < -1 OrElse value >= Count Then Throw New IndexOutOfRangeException("Index must be -1 or less than the number of items in the collection")
            _CurrentIndex = value
            OnPropertyChanged(New PropertyChangedEventArgs("CurrentIndex"))
        End Set
    End Property

    Public Function Undo() As T
        If CanUndo Then
            CurrentIndex -= 1
            Return Item(_CurrentIndex)
        End If
        Return Nothing
    End Function
    Public Function Redo() As T
        If CanRedo Then
            CurrentIndex += 1
            Return Item(_CurrentIndex)
        End If
        Return Nothing
    End Function
    Public Shadows Sub Push(item As T)
        Try
            ' Entries after the cursor are the redo branch. With A, B and C and the cursor on A,
            ' pushing D leaves A and D, with the cursor on D.
            If _CurrentIndex < Count Then
                Dim ind = _CurrentIndex + 1
                Do While ind < Count
                    RemoveAt(ind)
                Loop
            End If
            MyBase.Add(item)
            CurrentIndex += 1
        Catch ex As Exception
            Stop
        End Try
    End Sub
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Items go through the inner list, so the copy raises no change events while it is built.
        Dim cln As New UndoRedoObservableCollection(Of T) With {._CurrentIndex = Me._CurrentIndex}
        For Each itm In Items
            cln.Items.Add(CType(itm.Clone, T))
        Next
        Return cln
    End Function

    Public ReadOnly Property CanUndo As Boolean
        Get
            ' Entry 0 is the starting state, so undo stops there.
            Return Me.Count > 0 AndAlso Me._CurrentIndex > 0
        End Get
    End Property
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return Me._CurrentIndex < Me.Count - 1
        End Get
    End Property
End Class
