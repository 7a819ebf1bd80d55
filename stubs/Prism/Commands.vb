''' <summary>Stand-in for the Prism library's command types, written for this module.</summary>
Imports System.Collections.Generic
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands

    ''' <summary>A command that calls a typed execute method and an optional can-execute method.</summary>
    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_ExecuteMethod As Action(Of T)
        Private ReadOnly m_CanExecuteMethod As Func(Of T, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Nothing)
        End Sub

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            ' Only a null execute method throws here. Prism's DelegateCommand(Of T) also rejects a
            ' null can-execute method and a non-nullable value type for T. This stub instead
            ' treats a missing can-execute method as always true.
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            m_ExecuteMethod = executeMethod
            m_CanExecuteMethod = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            If m_CanExecuteMethod Is Nothing Then Return True
            Return m_CanExecuteMethod(parameter)
        End Function

        Public Sub Execute(parameter As T)
            m_ExecuteMethod(parameter)
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(ToParameter(parameter))
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(ToParameter(parameter))
        End Sub

        Private Shared Function ToParameter(parameter As Object) As T
            If parameter Is Nothing Then Return Nothing
            Return CType(parameter, T)
        End Function
    End Class

    ''' <summary>A command that forwards to all of its registered commands.</summary>
    Public Class CompositeCommand
        Implements ICommand

        Private ReadOnly m_Commands As New List(Of ICommand)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        ''' <summary>The live list of registered commands.</summary>
        Public Overridable ReadOnly Property RegisteredCommands As IList(Of ICommand)
            Get
                Return m_Commands
            End Get
        End Property

        ''' <summary>Adds a command; registering the same command twice does nothing.</summary>
        Public Overridable Sub RegisterCommand(command As ICommand)
            If command Is Nothing Then Throw New ArgumentNullException(NameOf(command))
            If command Is Me Then Throw New ArgumentException("A composite command cannot contain itself.", NameOf(command))
            ' A duplicate registration is ignored here, whereas Prism's CompositeCommand throws
            ' InvalidOperationException.
            If m_Commands.Contains(command) Then Return
            m_Commands.Add(command)
            AddHandler command.CanExecuteChanged, AddressOf OnRegisteredCanExecuteChanged
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>True only when there are registered commands and all of them can execute.</summary>
        Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            If m_Commands.Count = 0 Then Return False
            For Each command As ICommand In m_Commands.ToArray()
                If Not command.CanExecute(parameter) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Executes every registered command in registration order.</summary>
        Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
            For Each command As ICommand In m_Commands.ToArray()
                command.Execute(parameter)
            Next
        End Sub

        Private Sub OnRegisteredCanExecuteChanged(sender As Object, e As EventArgs)
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class

End Namespace
