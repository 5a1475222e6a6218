' Adapts a pair of delegates to WPF's ICommand so that window methods can be bound as commands. An
' execute action is required. A can-execute predicate is optional, and without it the command is
' always enabled. Change notification is handed to CommandManager.RequerySuggested, so WPF
' re-queries CanExecute on its own input and focus triggers and the command never raises the event
' itself.
Imports System.ComponentModel
Imports System.Windows.Input

Namespace Helpers
    Public Class RelayCommand
        Implements ICommand

#Region "Fields"
        ReadOnly _canExecute As Predicate(Of Object)
        ReadOnly _execute As Action(Of Object)
#End Region ' Fields

#Region "Constructors"

        Public Sub New(ByVal execute As Action(Of Object))
            Me.New(execute, Nothing)
        End Sub

        ''' <summary>
        ''' A null execute action throws here instead of failing later inside Execute. A null
        ''' canExecute is allowed.
        ''' </summary>
        Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
            If execute Is Nothing Then
                Throw New ArgumentNullException("execute")
            End If

            _execute = execute
            _canExecute = canExecute
        End Sub
#End Region

#Region "ICommand Members"

        <DebuggerStepThrough()>
        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            ' With no predicate, every parameter counts as executable.
            Return If(_canExecute Is Nothing, True, _canExecute(parameter))
        End Function

        ''' <summary>
        ''' Subscribers are attached directly to RequerySuggested. The empty RaiseEvent means
        ''' nothing in this class ever fires the event.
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


        ''' <summary>
        ''' Calls the delegate without checking CanExecute. That check is left to the WPF command
        ''' source.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _execute(parameter)
        End Sub

#End Region
    End Class
End Namespace
