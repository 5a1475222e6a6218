' Dialog for editing one ObjectOpt: a Keep If rule and an Else If rule whose action is a layer or
' a release of the anchor. The window is its own DataContext, so the XAML binds to its dependency
' properties and RelayCommands. The rule buttons open a modal RuleBuilder through AutoCAD and
' store its result. OK's CanExecute validates both rules against lspecFile and reports the first
' problem in ErrorMessage. Ok then normalizes the rule strings and closes with DialogResult True.
' ShowReleaseAnchor is read only when choosing the wording of the missing-action error.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace Views
Public Class EditObjectOpt
    Inherits Window

    ''' <summary>
    ''' Dependency properties give XAML bindings change notification. ErrorMessage holds the message
    ''' from the most recent failed OK check.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
               "ErrorMessage", GetType(String), GetType(EditObjectOpt))
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register(
               "SelEntCount", GetType(Integer), GetType(EditObjectOpt))
    Public Shared ReadOnly ObjectOptProperty As DependencyProperty = DependencyProperty.Register(
               "ObjectOpt", GetType(ObjectOpt), GetType(EditObjectOpt))
    Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register(
               "Layers", GetType(ObservableCollection(Of LayerModel)), GetType(EditObjectOpt))
    Public Shared ReadOnly CurrentLayerProperty As DependencyProperty = DependencyProperty.Register(
               "CurrentLayer", GetType(LayerModel), GetType(EditObjectOpt))
    ''' <summary>
    ''' OkCommand_CanExecute reads this flag only to decide whether a missing Else If action is
    ''' worded as a missing action or as a missing layer.
    ''' </summary>
    Public Shared ReadOnly ShowReleaseAnchorProperty As DependencyProperty = DependencyProperty.Register(
               "ShowReleaseAnchor", GetType(Boolean), GetType(EditObjectOpt))

    ''' <summary>
    ''' Path used by every OptRule, ValidRule, RuleBuilder and GetOptGroups call in this window. It
    ''' must be assigned before any rule is built or validated.
    ''' </summary>
    Public lspecFile As String
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property

    Public Property ObjectOpt As ObjectOpt
        Get
            Return GetValue(ObjectOptProperty)
        End Get
        Set(value As ObjectOpt)
            SetValue(ObjectOptProperty, value)
        End Set
    End Property

    Public Property Layers As ObservableCollection(Of LayerModel)
        Get
            Return GetValue(LayersProperty)
        End Get
        Set(value As ObservableCollection(Of LayerModel))
            SetValue(LayersProperty, value)
        End Set
    End Property

    Public Property CurrentLayer As LayerModel
        Get
            Return GetValue(CurrentLayerProperty)
        End Get
        Set(value As LayerModel)
            SetValue(CurrentLayerProperty, value)
        End Set
    End Property

    Public Property ShowReleaseAnchor As Boolean
        Get
            Return GetValue(ShowReleaseAnchorProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowReleaseAnchorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Opens a modal RuleBuilder seeded with rl parsed as an OptRule and with option groups from
    ''' lspecFile. It returns the builder's rule string only when the dialog result is True;
    ''' otherwise rl comes back untouched, so cancelling never clears a rule.
    ''' </summary>
    Private Function BuildRule(rl As String) As String
        Dim rb As New RuleBuilder(lspecFile) With {
            .Rule = New OptRule(lspecFile, rl),
            .OptGroups = GetOptGroups(lspecFile, Nothing, Nothing, True)
        }
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb) Then
            Return rb.Rule.GetRuleString()
        Else
            Return rl
        End If
    End Function

    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        ObjectOpt.Rule = BuildRule(ObjectOpt.Rule)
    End Sub

    Private Sub ElseIfRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        ObjectOpt.ElseIfRule = BuildRule(ObjectOpt.ElseIfRule)
    End Sub

    ''' <summary>
    ''' Both rules pass through OptRule and GetRuleString, so ObjectOpt keeps the normalized text.
    ''' DialogResult can only be set when the window was shown with ShowDialog.
    ''' </summary>
    Private Sub Ok()
        Dim r As New OptRule(lspecFile, ObjectOpt.Rule)
        ObjectOpt.Rule = r.GetRuleString()

        r = New OptRule(lspecFile, ObjectOpt.ElseIfRule)
        ObjectOpt.ElseIfRule = r.GetRuleString()

        DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property OkCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Validation stops at the first failure and puts its message in ErrorMessage. An Else If rule
    ''' without a Keep If rule is refused first. Each rule must then pass ValidRule, where Nothing
    ''' means valid and a RulePart marks the error. Finally, a non-empty Else If rule needs a layer
    ''' name or ReleaseAnchor.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If String.IsNullOrEmpty(ObjectOpt.Rule) And Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule) Then
            ErrorMessage = "Keep If must be set w/Else If"
            Return False
        End If

        'check rule(s) for validity
        Dim r As New OptRule(lspecFile, ObjectOpt.Rule)
        Dim rp As RulePart = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
            Return False
        End If
        r = New OptRule(lspecFile, ObjectOpt.ElseIfRule)
        rp = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
            Return False
        End If

        'if else if must have layer or anchor release
        If Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule) Then
            ' Else If set, no layer and ReleaseAnchor False: with ShowReleaseAnchor True the
            ' message is "No action selected", otherwise "No Layer selected". In both cases OK
            ' stays disabled. Setting either a layer name or ReleaseAnchor satisfies the check.
            If String.IsNullOrEmpty(ObjectOpt.ElseIfLayer.Name) And Not ObjectOpt.ReleaseAnchor Then
                If ShowReleaseAnchor Then
                    ErrorMessage = "No action selected for Else If rule"
                Else
                    ErrorMessage = "No Layer selected for Else If rule"
                End If
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub OkCommand_Execute(oo As ObjectOpt)
        Ok()
    End Sub

    Public ReadOnly Property CancelCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so the caller does not get True and ObjectOpt is left
    ''' unnormalized.
    ''' </summary>
    Private Sub CancelCommand_Execute(oo As ObjectOpt)
        Close()
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ObjectOpt = New ObjectOpt
        ' ObjectOpt exists before DataContext is set, so the first binding pass and every
        ' CanExecute call can dereference it.
        Me.DataContext = Me
    End Sub

    Public ReadOnly Property ReleaseAnchorCheckCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf ReleaseAnchorCheckCommand_Execute, AddressOf ReleaseAnchorCheckCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only while ElseIfRule has text, which ties the release-anchor option to the presence
    ''' of an Else If rule.
    ''' </summary>
    Private Function ReleaseAnchorCheckCommand_CanExecute(obj As Object) As Boolean
        If Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule) Then
            Return True
        End If
        Return False
    End Function

    Private Sub ReleaseAnchorCheckCommand_Execute(obj As Object)
    End Sub
End Class
End Namespace
