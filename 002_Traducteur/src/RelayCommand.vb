''' <summary>
''' A command that runs the given action with the command parameter; it can always execute.
''' </summary>
Public Class RelayCommand
    Implements System.Windows.Input.ICommand

    Private ReadOnly _Execute As Action(Of Object)

    Public Sub New(execute As Action(Of Object))
        _Execute = execute
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        _Execute(parameter)
    End Sub
End Class
