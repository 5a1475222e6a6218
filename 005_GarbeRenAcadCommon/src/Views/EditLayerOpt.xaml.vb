' Dialog for editing one LayerOpt: a Keep If rule, an optional Else If rule and the layer used for
' the Else If case. The window is its own DataContext, so the XAML binds directly to its
' dependency properties and commands. The rule buttons open a modal RuleBuilder through AutoCAD
' and write its result back into LayerOpt. OK's CanExecute checks both rules against lspecFile and
' puts the first problem in ErrorMessage. Ok normalizes both rule strings and closes with
' DialogResult True, while Escape and Cancel close without setting it.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace Views
''' <summary>
''' Interaction logic for EditLayerOpt.xaml
''' </summary>
Public Class EditLayerOpt
    Inherits Window

    ''' <summary>
    ''' Registered as dependency properties so that XAML bindings see changes. ErrorMessage carries
    ''' the text of the first OK check that failed.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
                   "ErrorMessage", GetType(String), GetType(EditLayerOpt))
    Public Shared ReadOnly LayerOptProperty As DependencyProperty = DependencyProperty.Register(
               "LayerOpt", GetType(LayerOpt), GetType(EditLayerOpt))
    Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register(
               "Layers", GetType(ObservableCollection(Of LayerModel)), GetType(EditLayerOpt))
    Public Shared ReadOnly CurrentLayerProperty As DependencyProperty = DependencyProperty.Register(
               "CurrentLayer", GetType(LayerModel), GetType(EditLayerOpt))

    ''' <summary>
    ''' Path passed to every OptRule, ValidRule, RuleBuilder and GetOptGroups call here, so the
    ''' caller must set it before a rule is built or confirmed.
    ''' </summary>
    Public lspecFile As String
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, Value)
        End Set
    End Property

    Public Property LayerOpt As LayerOpt
        Get
            Return GetValue(LayerOptProperty)
        End Get
        Set(value As LayerOpt)
            SetValue(LayerOptProperty, Value)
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

    ''' <summary>
    ''' Parses rl into an OptRule and shows it in a modal RuleBuilder with option groups loaded from
    ''' lspecFile. The rebuilt string is returned only when the builder reports True; a cancelled
    ''' builder gives back rl unchanged.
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
        LayerOpt.Rule = BuildRule(LayerOpt.Rule)
    End Sub

    Private Sub ElseIfRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        LayerOpt.ElseIfRule = BuildRule(LayerOpt.ElseIfRule)
    End Sub

    ''' <summary>
    ''' Each rule is round-tripped through OptRule, so the stored text is what GetRuleString
    ''' produces rather than what was typed. Setting DialogResult needs a window opened with
    ''' ShowDialog.
    ''' </summary>
    Private Sub Ok()
        Dim r As New OptRule(lspecFile, LayerOpt.Rule)
        LayerOpt.Rule = r.GetRuleString()

        r = New OptRule(lspecFile, LayerOpt.ElseIfRule)
        LayerOpt.ElseIfRule = r.GetRuleString()

        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Escape closes with no DialogResult, so the caller does not get True. Enter is marked handled
    ''' and commits only while btnOk is enabled, the same gate a click faces.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then
            Close()
        ElseIf e.Key = Input.Key.Enter Then
            e.Handled = True
            If btnOk.IsEnabled Then
                Ok()
            End If
        End If

    End Sub

    Public ReadOnly Property OkCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Checks run in order and stop at the first failure. An Else If rule needs a Keep If rule,
    ''' each rule must pass ValidRule (which returns the offending RulePart, or Nothing when valid),
    ''' and a non-empty Else If rule needs a layer name. For example, an empty Rule with ElseIfRule
    ''' set fails at the first check, before either rule is parsed.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If String.IsNullOrEmpty(LayerOpt.Rule) And Not String.IsNullOrEmpty(LayerOpt.ElseIfRule) Then
            ErrorMessage = "Keep If must be set w/Else If"
            Return False
        End If

        'check rule(s) for validity
        Dim r As New OptRule(lspecFile, LayerOpt.Rule)
        Dim rp As RulePart = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
            Return False
        End If
        r = New OptRule(lspecFile, LayerOpt.ElseIfRule)
        rp = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
            Return False
        End If

        'if else if must have layer
        If Not String.IsNullOrEmpty(LayerOpt.ElseIfRule) Then
            If String.IsNullOrEmpty(LayerOpt.ElseIfLayer.Name) Then
                ErrorMessage = "No Layer selected for Else If rule"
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
    Private Sub CancelCommand_Execute(oo As ObjectOpt)
        Close()
    End Sub

    Sub New()

        InitializeComponent()

        ' LayerOpt is created before the window becomes its own DataContext, so bindings and
        ' OkCommand_CanExecute do not start with Nothing.
        LayerOpt = New LayerOpt
        Me.DataContext = Me
    End Sub
End Class
End Namespace
