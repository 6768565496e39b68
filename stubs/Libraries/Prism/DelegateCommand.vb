' Stand-in for Prism's delegate commands (Microsoft.Practices.Prism.Commands). They implement
' System.Windows.Input.ICommand from System.dll and use no WPF, so view models run under Mono.
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands

    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of Object)
        Private ReadOnly m_CanExecute As Func(Of Object, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Protected Sub New(executeMethod As Action(Of Object), canExecuteMethod As Func(Of Object, Boolean))
            ' No null check here, unlike Prism, whose constructor throws ArgumentNullException for
            ' a missing delegate; in this stub a missing delegate only fails when the command is
            ' run or queried.
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Protected Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute(parameter)
        End Function

        Protected Sub Execute(parameter As Object) Implements ICommand.Execute
            m_Execute(parameter)
        End Sub
    End Class

    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Public Sub New(executeMethod As Action)
            MyBase.New(Sub(o) executeMethod(), Function(o) True)
        End Sub
    End Class

    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            MyBase.New(Sub(o) executeMethod(CType(o, T)), Function(o) canExecuteMethod(CType(o, T)))
        End Sub

        Public Overloads Sub Execute(parameter As T)
            MyBase.Execute(parameter)
        End Sub
    End Class
End Namespace
