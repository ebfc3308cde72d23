' Stand-in for Prism's DelegateCommand(Of T): a small working replacement (execute, canExecute,
' RaiseCanExecuteChanged).
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands
    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of T)
        Private ReadOnly m_CanExecute As Func(Of T, Boolean)

        ''' <summary>
        ''' Prism's constructor throws ArgumentNullException when either delegate is Nothing; here
        ''' nothing is checked, and a missing canExecute counts as always executable.
        ''' </summary>
        Public Sub New(execute As Action(Of T), canExecute As Func(Of T, Boolean))
            m_Execute = execute
            m_CanExecute = canExecute
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As T) As Boolean
            Return m_CanExecute Is Nothing OrElse m_CanExecute(parameter)
        End Function

        Public Sub Execute(parameter As T)
            m_Execute(parameter)
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(CType(parameter, T))
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(CType(parameter, T))
        End Sub
    End Class
End Namespace
