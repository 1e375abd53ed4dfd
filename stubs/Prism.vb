' Stand-in for Prism's DelegateCommand, which no registry here serves: an ICommand that calls its action
' with the parameter.
Namespace Prism.Commands
    Public Class DelegateCommand(Of T)
        Implements System.Windows.Input.ICommand

        Private ReadOnly _execute As Action(Of T)

        Public Sub New(execute As Action(Of T))
            _execute = execute
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _execute(CType(parameter, T))
        End Sub
    End Class
End Namespace
