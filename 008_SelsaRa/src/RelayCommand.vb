''' <summary>
''' ICommand over delegates. Without a canExecute the command can always run.
''' </summary>
Public Class RelayCommand
    Inherits RelayCommand(Of Object)

    ''' <summary>
    ''' The untyped form: parameters pass through as Object unchanged, and omitting canExecute gives
    ''' a command that is always enabled.
    ''' </summary>
    Public Sub New(execute As Action(Of Object), Optional canExecute As Func(Of Object, Boolean) = Nothing)
        MyBase.New(execute, canExecute)
    End Sub
End Class

Public Class RelayCommand(Of T)
    Implements ICommand

    Private ReadOnly _execute As Action(Of T)
    Private ReadOnly _canExecute As Func(Of T, Boolean)

    Public Sub New(execute As Action(Of T), Optional canExecute As Func(Of T, Boolean) = Nothing)
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' The parameter is converted to T before the predicate sees it; Nothing becomes T's
        ' default, e.g. 0 when T is Integer.
        Return _canExecute Is Nothing OrElse _canExecute(CType(parameter, T))
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' Same conversion as in CanExecute; the delegate runs whether or not CanExecute passed.
        _execute(CType(parameter, T))
    End Sub
End Class
