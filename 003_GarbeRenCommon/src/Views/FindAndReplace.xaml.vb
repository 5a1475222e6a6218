' Dialog that collects a search text and a replacement text and exposes them as the FindWhat and
' ReplaceWith dependency properties bound by the window. OK is enabled only when FindWhat is
' non-empty and neither value has leading or trailing whitespace. Closing with OK sets
' DialogResult True and leaves both values in their properties.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace Views
Public Class FindAndReplace
    Inherits Window


    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = _
        DependencyProperty.Register("ErrorMessage", GetType(String), _
        GetType(FindAndReplace))

    Public Shared ReadOnly FindWhatProperty As DependencyProperty = _
        DependencyProperty.Register("FindWhat", GetType(String), _
        GetType(FindAndReplace))

    Public Shared ReadOnly ReplaceWithProperty As DependencyProperty = _
        DependencyProperty.Register("ReplaceWith", GetType(String), _
        GetType(FindAndReplace))


    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property FindWhat() As String
        Get
            Return GetValue(FindWhatProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FindWhatProperty, value)
        End Set
    End Property

    Public Property ReplaceWith() As String
        Get
            Return GetValue(ReplaceWithProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceWithProperty, value)
        End Set
    End Property

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean

        ' ReplaceWith may be empty, so replacing with nothing is allowed; Trim strips any
        ' whitespace, so a value such as 'abc ' fails because it differs from its trimmed form
        ' 'abc'.
        If String.IsNullOrEmpty(FindWhat) Then
            ErrorMessage = "'Find what' cannot be empty."
            Return False
        ElseIf FindWhat.Trim() <> FindWhat OrElse _
               ReplaceWith.Trim() <> ReplaceWith Then
            ErrorMessage = "'Find what' and 'Repalce with' " & vbCrLf & _
            "cannot contain leading or trailing spaces."
            Return False
        End If

        ErrorMessage = ""

        Return True
    End Function

    Private Sub OkCommand_Execute(ByVal grp As Models.OptGroup)
        ' OK only records acceptance; no searching or replacing is done in this dialog.
        Me.DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean

        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal grp As Models.OptGroup)
        Close()
    End Sub

    Public Sub New()
        Me.InitializeComponent()
        ' Both texts start as empty strings rather than Nothing, so the Trim comparisons in
        ' OkCommand_CanExecute can run before the user types anything.
        FindWhat = ""
        ReplaceWith = ""
        ErrorMessage = ""
        Me.DataContext = Me
    End Sub
End Class
End Namespace
