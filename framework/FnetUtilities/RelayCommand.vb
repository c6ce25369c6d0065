Imports System.Windows.Input

Namespace FnetUtilities

    ''' <summary>
    ''' A command that passes its parameter to a delegate; it can always execute.
    ''' </summary>
    Public Class RelayCommand
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of Object)

        ''' <summary>
        ''' Never raised: the command can always execute.
        ''' </summary>
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(ByVal execute As Action(Of Object))
            Me.m_Execute = execute
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            Me.m_Execute(parameter)
        End Sub

    End Class

End Namespace
