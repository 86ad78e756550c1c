' Wraps an assignable Action as a WPF ICommand. Execute runs acao when it is set, and CanExecute
' always returns True, so bound controls stay enabled.
Imports System.Windows.Input

Public Class ButtonCommands
    Implements ICommand
    Public acao As System.Action

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        If acao IsNot Nothing Then
            acao()
        End If
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
End Class
