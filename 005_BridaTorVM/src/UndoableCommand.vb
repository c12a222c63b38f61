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
    Public Sub New(signatureExecute As Action, signatureUndo As Action)
        MyBase.New(signatureExecute)
        _Undo = signatureUndo
    End Sub

    Public Sub New(signatureExecute As Action, signatureCanExecute As Func(Of Boolean), signatureUndo As Action, signatureCanUndo As Func(Of Boolean))
        MyBase.New(signatureExecute, signatureCanExecute)
        _Undo = signatureUndo
        _CanUndo = signatureCanUndo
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
