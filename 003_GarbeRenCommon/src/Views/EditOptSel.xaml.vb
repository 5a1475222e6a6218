Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Namespace Views
''' <summary>
''' Edits tmpOptSel, while OriginalOptSel keeps the values from before the edit (an empty option
''' when adding). The caller sets lspecFile, OptGroups, OriginalOptSel and tmpOptSel, whose
''' OptGroup must be one of OptGroups.
''' </summary>
Public Class EditOptSel
    Inherits Window

    ''' <summary>
    ''' Handed to the GarbeRenXml lookups and to OptRule on every validation pass and again on Ok,
    ''' so the caller must set it before the dialog is shown.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' ErrorMessage is a dependency property, so bound controls show each message as soon as the
    ''' CanExecute check writes it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditOptSel))
    Public Shared ReadOnly OriginalOptSelProperty As DependencyProperty = DependencyProperty.Register("OriginalOptSel", GetType(Models.OptSel), GetType(EditOptSel))
    Public Shared ReadOnly tmpOptSelProperty As DependencyProperty = DependencyProperty.Register("tmpOptSel", GetType(Models.OptSel), GetType(EditOptSel))
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of Models.OptGroup)), GetType(EditOptSel))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property OriginalOptSel() As Models.OptSel
        Get
            Return GetValue(OriginalOptSelProperty)
        End Get
        Set(ByVal value As Models.OptSel)
            SetValue(OriginalOptSelProperty, value)
        End Set
    End Property
    Public Property tmpOptSel() As Models.OptSel
        Get
            Return GetValue(tmpOptSelProperty)
        End Get
        Set(ByVal value As Models.OptSel)
            SetValue(tmpOptSelProperty, value)
        End Set
    End Property
    Public Property OptGroups() As ObservableCollection(Of Models.OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new RelayCommand around the same two methods, so the command holds no
    ''' state of its own.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Only the first failure is reported: group, code, duplicate code, name, rule.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        ' The parameter is only type-checked; every later test reads tmpOptSel instead.
        If Not TypeOf obj Is Models.OptSel Then Return False
        ' Each time the command is re-queried, this check rewrites ErrorMessage, so the dialog
        ' always shows the current first failure.
        If tmpOptSel.OptGroup Is Nothing Then
            ErrorMessage = "Please select a Group."
        ElseIf String.IsNullOrEmpty(tmpOptSel.Code) OrElse tmpOptSel.Code.Contains(" ") Then
            ErrorMessage = "Code cannot be empty or contain spaces."
        ElseIf tmpOptSel.Code.ToLower <> OriginalOptSel.Code.ToLower AndAlso
               (GarbeRenXml.GetOptSel(lspecFile, New Models.OptSel(tmpOptSel.Code, ""), False) IsNot Nothing OrElse
                GarbeRenXml.GetOptGroupByCode(lspecFile, tmpOptSel.Code, False) IsNot Nothing) Then
            ' Reached when the code differs from OriginalOptSel's code, ignoring case, and is
            ' already used by an option or a group in lspecFile. Renaming "ab" to "AB" skips both
            ' lookups, so a change of case alone is allowed.
            ErrorMessage = "Code '" & tmpOptSel.Code & "' already exists."
        ElseIf String.IsNullOrEmpty(tmpOptSel.Name) Then
            ErrorMessage = "'Name' cannot be empty."
        ElseIf New Models.OptRule(lspecFile, tmpOptSel.Rule).ValidRule(lspecFile) IsNot Nothing Then
            ErrorMessage = "Rule error."
        Else
            ' Clearing the message on success removes the last failure from the dialog.
            ErrorMessage = ""
            Return True
        End If
        ' Every failing branch ends here after setting its message.
        Return False
    End Function

    ''' <summary>
    ''' The rule is rewritten before DialogResult is set, so the caller reads the normalised rule
    ''' string from tmpOptSel.
    ''' </summary>
    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' The rule is stored in the form OptRule.GetRuleString produces, as EditOptGroup does.
        tmpOptSel.Rule = New Models.OptRule(lspecFile, tmpOptSel.Rule).GetRuleString
        Me.DialogResult = True
        Close()
    End Sub

    Public Sub New()
        Me.InitializeComponent()
        ' Setting the DataContext to the window itself lets the XAML bind directly to
        ' ErrorMessage, tmpOptSel, OptGroups and OkCommand.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
