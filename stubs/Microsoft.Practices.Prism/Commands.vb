' Stand-in for Prism 4 (Microsoft.Practices.Prism.Commands): not the real library, only what TORRANOR's files call.
Imports System.Windows.Input

Namespace Global.Microsoft.Practices.Prism.Commands

    ''' <summary>
    ''' A command over an execute and a can-execute delegate. CanExecuteChanged is raised only by
    ''' RaiseCanExecuteChanged.
    ''' </summary>
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of Object)
        Private ReadOnly m_CanExecute As Func(Of Object, Boolean)

        Protected Sub New(executeMethod As Action(Of Object), canExecuteMethod As Func(Of Object, Boolean))
            If executeMethod Is Nothing Then Throw New ArgumentNullException("executeMethod")
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub RaiseCanExecuteChanged()
            OnCanExecuteChanged()
        End Sub

        Protected Overridable Sub OnCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function CanExecuteCommand(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute(parameter)
        End Function

        Private Sub ExecuteCommand(parameter As Object) Implements ICommand.Execute
            m_Execute(parameter)
        End Sub
    End Class

    ''' <summary>
    ''' A command whose parameter is of type T; without a can-execute delegate it can always run.
    ''' </summary>
    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Nothing)
        End Sub

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            MyBase.New(Sub(o As Object) executeMethod(ToParameter(o)),
                       Function(o As Object) canExecuteMethod Is Nothing OrElse canExecuteMethod(ToParameter(o)))
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return DirectCast(Me, ICommand).CanExecute(parameter)
        End Function

        Public Sub Execute(parameter As T)
            DirectCast(Me, ICommand).Execute(parameter)
        End Sub

        Private Shared Function ToParameter(parameter As Object) As T
            If parameter Is Nothing Then Return Nothing
            Return DirectCast(parameter, T)
        End Function
    End Class

    ''' <summary>
    ''' Runs every registered command. It can execute when it holds at least one command and each
    ''' of them can execute; a change of any of them is passed on as its own CanExecuteChanged.
    ''' </summary>
    Public Class CompositeCommand
        Implements ICommand

        Private ReadOnly m_Commands As New List(Of ICommand)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Overridable Sub RegisterCommand(command As ICommand)
            If command Is Nothing Then Throw New ArgumentNullException("command")
            If command Is Me Then Throw New ArgumentException("A composite command cannot register itself.")
            SyncLock m_Commands
                If m_Commands.Contains(command) Then Throw New InvalidOperationException("The command is already registered.")
                m_Commands.Add(command)
            End SyncLock
            AddHandler command.CanExecuteChanged, AddressOf OnRegisteredCommandCanExecuteChanged
            OnCanExecuteChanged()
        End Sub

        ''' <summary>
        ''' A copy: changing it leaves the registered commands as they are.
        ''' </summary>
        Public ReadOnly Property RegisteredCommands As IList(Of ICommand)
            Get
                SyncLock m_Commands
                    Return m_Commands.ToList()
                End SyncLock
            End Get
        End Property

        Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Dim commands As IList(Of ICommand) = RegisteredCommands
            Return commands.Count > 0 AndAlso commands.All(Function(c) c.CanExecute(parameter))
        End Function

        Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
            For Each command As ICommand In RegisteredCommands
                command.Execute(parameter)
            Next
        End Sub

        Protected Overridable Sub OnCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnRegisteredCommandCanExecuteChanged(sender As Object, e As EventArgs)
            OnCanExecuteChanged()
        End Sub
    End Class

End Namespace
