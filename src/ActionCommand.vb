Imports System.Windows.Input

''' <summary>
''' A command that runs the action it was made with; it can always execute.
''' </summary>
Public Class ActionCommand
    Implements ICommand
    Private ReadOnly _Action As Action

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub New(action As Action)
        _Action = action
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _Action()
    End Sub
End Class
