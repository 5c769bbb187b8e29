''' <summary>
''' A command built from an execute Sub and a can-execute Function. Title and ToolTip are bound by
''' the buttons that run it.
''' </summary>
Public Class CRelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Func(Of Object, Boolean)

    Public Sub New(execute As Action(Of Object), canExecute As Func(Of Object, Boolean))
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Property Title As String

    Public Property ToolTip As String

    ''' <summary>
    ''' WPF asks again whenever CommandManager suggests it, e.g. after input or focus changes.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return _canExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub
End Class
