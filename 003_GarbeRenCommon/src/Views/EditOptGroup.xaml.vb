' Dialog that edits an option group through a working copy, tmpOptGroup, while OriginalOptGroup
' keeps the values from before editing so the name and code uniqueness checks can skip values that
' did not change. The caller must set lspecFile and both group properties before the window is
' used, because the rule builder, the validation lookups and Ok all pass lspecFile to GarbeRenXml
' or Models.OptRule. OkCommand's CanExecute checks the name, the code, the default selection and
' the rule, in that order. It stops at the first failure and shows its text through ErrorMessage.
' Ok then normalizes the rule string and closes with DialogResult True.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace Views
Public Class EditOptGroup
    Inherits Window


    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = _
        DependencyProperty.Register("ErrorMessage", GetType(String), _
        GetType(EditOptGroup))

    Public Shared ReadOnly OriginalOptGroupProperty As DependencyProperty = _
        DependencyProperty.Register("OriginalOptGroup", GetType(Models.OptGroup), _
        GetType(EditOptGroup))

    Public Shared ReadOnly tmpOptGroupProperty As DependencyProperty = _
        DependencyProperty.Register("tmpOptGroup", GetType(Models.OptGroup), _
        GetType(EditOptGroup))


    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property OriginalOptGroup() As Models.OptGroup
        Get
            Return GetValue(OriginalOptGroupProperty)
        End Get
        Set(ByVal value As Models.OptGroup)
            SetValue(OriginalOptGroupProperty, value)
        End Set
    End Property

    Public Property tmpOptGroup() As Models.OptGroup
        Get
            Return GetValue(tmpOptGroupProperty)
        End Get
        Set(ByVal value As Models.OptGroup)
            SetValue(tmpOptGroupProperty, value)
        End Set
    End Property

    Private Sub RequireSel_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing the default when a selection is no longer required stops a stale default from
        ' being kept; OkCommand_CanExecute demands a default only while RequireSel is set.
        tmpOptGroup.DefaultSel = Nothing
    End Sub

    Private Sub RuleBuilder_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The builder is seeded with the current rule parsed into an OptRule and with the groups
        ' read from the same file; the edited rule is written back as a string only when the
        ' builder is accepted, so cancelling leaves tmpOptGroup.Rule unchanged.
        Dim builder As New RuleBuilder(lspecFile)
        builder.Rule = New Models.OptRule(lspecFile, tmpOptGroup.Rule)
        builder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        If builder.ShowDialog() = True Then
            tmpOptGroup.Rule = builder.Rule.GetRuleString

        End If
    End Sub

    Private Sub Ok()

        ' Round-tripping the rule through OptRule stores it in the string form GetRuleString
        ' produces rather than exactly as it was typed.
        tmpOptGroup.Rule = New Models.OptRule(lspecFile, tmpOptGroup.Rule).GetRuleString

        Me.DialogResult = True
        Close()

    End Sub

    Public ReadOnly Property OkCommand() As ICommand
        Get
            ' A new RelayCommand is built on every read of this property, and OK is enabled only
            ' when the command parameter is an OptGroup.
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Runs as CanExecute, so besides enabling OK it sets ErrorMessage as a side effect; a
    ''' parameter that is not an OptGroup disables OK without touching the message.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is Models.OptGroup Then

            If tmpOptGroup.Name.Length < 1 Then
                ErrorMessage = "'Name' cannot be empty."
                Return False
            ElseIf tmpOptGroup.Name.ToLower = "system" Then
                ErrorMessage = "'SYSTEM' group cannot be created."
                Return False
            ElseIf (OriginalOptGroup.Name.Length > 0 And OriginalOptGroup.Name.ToLower <> tmpOptGroup.Name.ToLower) Or _
               OriginalOptGroup.Name.Length < 1 Then

                ' The duplicate lookup runs only for a new group (empty original name) or a
                ' renamed one, compared ignoring case: an original 'Color' edited to 'color' skips
                ' it, while 'Color' edited to 'Size' runs it.
                If (GarbeRenXml.GetOptGroup(lspecFile, tmpOptGroup, False) IsNot Nothing) Then
                    ErrorMessage = "Name '" & tmpOptGroup.Name & "' already exists."
                    Return False
                End If
            End If


            ' Spaces are rejected first; the duplicate lookup below then runs only when a
            ' non-empty code differs, ignoring case, from a non-empty original code, or when a
            ' code is added where the original had none.
            If tmpOptGroup.Code.Contains(" ") Then
                ErrorMessage = "Code cannot contain spaces."
                Return False
            ElseIf (Not String.IsNullOrEmpty(tmpOptGroup.Code) AndAlso _
               (OriginalOptGroup.Code.Length > 0 AndAlso OriginalOptGroup.Code.ToLower <> tmpOptGroup.Code.ToLower)) OrElse _
              (String.IsNullOrEmpty(OriginalOptGroup.Code) AndAlso Not String.IsNullOrEmpty(tmpOptGroup.Code)) Then

                ' A code must not match any option selection code or any other group code, so both
                ' lookups are made.
                If GarbeRenXml.GetOptSel(lspecFile, New Models.OptSel(tmpOptGroup.Code, ""), False) IsNot Nothing OrElse _
                   GarbeRenXml.GetOptGroupByCode(lspecFile, tmpOptGroup.Code, False) IsNot Nothing Then
                    ErrorMessage = "Code '" & tmpOptGroup.Code & "' already exists."
                    Return False
                End If

            End If

            If tmpOptGroup.RequireSel And tmpOptGroup.DefaultSel Is Nothing Then
                ErrorMessage = "Please select Default Option."
                Return False
            Else
                Dim rule As New Models.OptRule(lspecFile, tmpOptGroup.Rule)
                ' ValidRule returns the rule part where validation failed, or Nothing when the
                ' whole rule is valid.
                Dim rp As Models.RulePart = rule.ValidRule(lspecFile)

                If rp IsNot Nothing Then
                    ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
                    Return False
                End If
            End If


            ErrorMessage = ""
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub OkCommand_Execute(ByVal grp As Models.OptGroup)
        Ok()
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

    Public lspecFile As String
    Public Sub New()
        Me.InitializeComponent()
        ' Binding to the window itself lets the XAML reach the dependency properties and commands
        ' directly.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
