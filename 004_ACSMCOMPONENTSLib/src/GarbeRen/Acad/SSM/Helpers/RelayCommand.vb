' Wraps an action delegate and an optional predicate as a WPF ICommand, so views can bind to plain
' methods. Execute and CanExecute forward the command parameter unchanged, and change notification
' rides on CommandManager.
Imports System.Windows.Input


Namespace GarbeRen.Acad.SSM.Helpers
Public Class RelayCommand
    Implements ICommand

#Region "Fields"

    ''' <summary>
    ''' Nothing means the command is always enabled.
    ''' </summary>
    Private ReadOnly _canExecute As Predicate(Of Object)
    Private ReadOnly _execute As Action(Of Object)

#End Region ' Fields

#Region "Constructors"

    Public Sub New(execute As Action(Of Object))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of Object), canExecute As Predicate(Of Object))
        ' Rejecting Nothing here guarantees Execute always has a delegate to call.
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub

#End Region ' Constructors

#Region "ICommand Members"

    ''' <summary>
    ''' The debugger steps over this because WPF calls CanExecute repeatedly while requerying.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return If(_canExecute Is Nothing, True, _canExecute(parameter))
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Handlers attach to CommandManager.RequerySuggested rather than a stored list, so
            ' they fire whenever WPF requeries commands; RaiseEvent is empty, so this class cannot
            ' trigger them itself.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

#End Region ' ICommand Members

End Class
End Namespace
