Imports System.Windows.Input

Namespace SmartViewDropList.Commands
''' <summary>
''' Command over a delegate. Without a canExecute delegate the command can always run.
''' </summary>
Public Class ActionCommand
    Implements ICommand

    ''' <summary>
    ''' Both delegates are fixed at construction; a Nothing canExecute is allowed and means always
    ''' enabled.
    ''' </summary>
    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Func(Of Object, Boolean)

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub New(execute As Action(Of Object), canExecute As Func(Of Object, Boolean))
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' OrElse short-circuits, so a Nothing predicate is never invoked; otherwise the
        ' predicate's answer for this parameter decides.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' Runs without consulting CanExecute; WPF command sources check it first, but direct
        ' callers must do so themselves.
        _execute(parameter)
    End Sub
End Class
End Namespace
