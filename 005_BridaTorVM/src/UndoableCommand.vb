Imports GalaSoft.MvvmLight.CommandWpf

''' <summary>
''' A RelayCommand that also carries an undo action and, optionally, a guard that says whether
''' undo is allowed.
''' </summary>
Public Class UndoableCommand
    Inherits RelayCommand

    ' Private fields
    Private _Undo As Action
    Private _CanUndo As Func(Of Boolean)

    ' Public Interface
    Public Sub New(execute As Action, undo As Action)
        MyBase.New(execute)
        _Undo = undo
    End Sub

    Public Sub New(execute As Action, canExecute As Func(Of Boolean), undo As Action, canUndo As Func(Of Boolean))
        MyBase.New(execute, canExecute)
        _Undo = undo
        _CanUndo = canUndo
    End Sub

    ''' <summary>
    ''' Executes the undo functionality
    ''' </summary>
    Public Overridable Sub Unexecute(parameter As Object)
        ' The parameter is ignored. This runs the undo action given to the constructor.
        _Undo()
    End Sub

    ''' <summary>
    ''' Defines whether the command can be undone or not
    ''' </summary>
    Public Function CanUnexecute(parameter As Object) As Boolean
        ' The parameter is ignored. Only the four-argument constructor supplies an undo guard;
        ' without one, undo is allowed.
        Return _CanUndo Is Nothing OrElse _CanUndo()
    End Function
End Class
