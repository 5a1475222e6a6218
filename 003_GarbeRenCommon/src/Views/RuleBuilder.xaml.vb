Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Edits a rule as text, with the options of OptGroups listed to add their codes. The caller sets
''' Rule and OptGroups before showing it; on Ok, Rule is parsed again from the text against
''' lspecFile.
''' </summary>
Public Class RuleBuilder
    Inherits Window

    Public Shared ReadOnly RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(OptRule), GetType(RuleBuilder))
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(RuleBuilder))

    Public Property Rule As OptRule
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As OptRule)
            SetValue(RuleProperty, value)
        End Set
    End Property

    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        tbRule.Text = Rule.GetRuleString
    End Sub

    ''' <summary>
    ''' Only options add their code; double-clicking a group does nothing.
    ''' </summary>
    Private Sub tvOptions_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        If TypeOf tvOptions.SelectedItem Is OptSel Then
            tbRule.Text = (tbRule.Text.TrimEnd & " " & CType(tvOptions.SelectedItem, OptSel).Code).Trim
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Rule = New OptRule(lspecFile, tbRule.Text)
        Me.DialogResult = True
        Close()
    End Sub

    Public lspecFile As String
    Public Sub New(ByVal _lspecFile As String)
        Me.InitializeComponent()
        lspecFile = _lspecFile
        Me.DataContext = Me
    End Sub
End Class
End Namespace
