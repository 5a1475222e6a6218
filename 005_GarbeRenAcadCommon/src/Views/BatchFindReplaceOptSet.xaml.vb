Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Picks the option to find (SelFindOpt) in the chosen option sets and the one that replaces it
''' (SelReplaceOpt).
''' </summary>
Public Class BatchFindReplaceOptSet

    ''' <summary>
    ''' FindOptSels and ReplaceOptSels are separate collections, so the options offered for finding
    ''' may differ from those offered as replacements; both are set from outside, and nothing here
    ''' fills them.
    ''' </summary>
    Public Shared ReadOnly FindOptSelsProperty As DependencyProperty = DependencyProperty.Register(
               "FindOptSels", GetType(ObservableCollection(Of OptSel)), GetType(BatchFindReplaceOptSet))
    Public Property FindOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(FindOptSelsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(FindOptSelsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceOptSelsProperty As DependencyProperty = DependencyProperty.Register(
               "ReplaceOptSels", GetType(ObservableCollection(Of OptSel)), GetType(BatchFindReplaceOptSet))
    Public Property ReplaceOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(ReplaceOptSelsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(ReplaceOptSelsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelFindOpt is the option searched for in each chosen option set, and SelReplaceOpt is the
    ''' one put in its place; both stay Nothing until picked.
    ''' </summary>
    Public Shared ReadOnly SelFindOptProperty As DependencyProperty = DependencyProperty.Register(
               "SelFindOpt", GetType(OptSel), GetType(BatchFindReplaceOptSet))
    Public Property SelFindOpt As OptSel
        Get
            Return GetValue(SelFindOptProperty)
        End Get
        Set(value As OptSel)
            SetValue(SelFindOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The window does not check that SelReplaceOpt is set, or that it differs from SelFindOpt,
    ''' before OK returns True; the caller has to handle those cases.
    ''' </summary>
    Public Shared ReadOnly SelReplaceOptProperty As DependencyProperty = DependencyProperty.Register(
               "SelReplaceOpt", GetType(OptSel), GetType(BatchFindReplaceOptSet))
    Public Property SelReplaceOpt As OptSel
        Get
            Return GetValue(SelReplaceOptProperty)
        End Get
        Set(value As OptSel)
            SetValue(SelReplaceOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One AutoCode flag covers both FindCodeTxt and ReplaceCodeTxt; the window only holds these
    ''' values for the bindings and the caller.
    ''' </summary>
    Public Shared ReadOnly AutoCodeProperty As DependencyProperty = DependencyProperty.Register(
               "AutoCode", GetType(Boolean), GetType(BatchFindReplaceOptSet))
    Public Property AutoCode As Boolean
        Get
            Return GetValue(AutoCodeProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' FindCodeTxt and ReplaceCodeTxt are plain text values with no default, so they are Nothing
    ''' until bound input or the caller sets them.
    ''' </summary>
    Public Shared ReadOnly FindCodeTxtProperty As DependencyProperty = DependencyProperty.Register(
               "FindCodeTxt", GetType(String), GetType(BatchFindReplaceOptSet))
    Public Property FindCodeTxt As String
        Get
            Return GetValue(FindCodeTxtProperty)
        End Get
        Set(value As String)
            SetValue(FindCodeTxtProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceCodeTxtProperty As DependencyProperty = DependencyProperty.Register(
               "ReplaceCodeTxt", GetType(String), GetType(BatchFindReplaceOptSet))
    Public Property ReplaceCodeTxt As String
        Get
            Return GetValue(ReplaceCodeTxtProperty)
        End Get
        Set(value As String)
            SetValue(ReplaceCodeTxtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One AutoName flag likewise covers both FindNameTxt and ReplaceNameTxt; this window neither
    ''' reads nor derives any of them.
    ''' </summary>
    Public Shared ReadOnly AutoNameProperty As DependencyProperty = DependencyProperty.Register(
               "AutoName", GetType(Boolean), GetType(BatchFindReplaceOptSet))
    Public Property AutoName As Boolean
        Get
            Return GetValue(AutoNameProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' FindNameTxt and ReplaceNameTxt are also Nothing until set, so a caller comparing them should
    ''' allow for that.
    ''' </summary>
    Public Shared ReadOnly FindNameTxtProperty As DependencyProperty = DependencyProperty.Register(
               "FindNameTxt", GetType(String), GetType(BatchFindReplaceOptSet))
    Public Property FindNameTxt As String
        Get
            Return GetValue(FindNameTxtProperty)
        End Get
        Set(value As String)
            SetValue(FindNameTxtProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceNameTxtProperty As DependencyProperty = DependencyProperty.Register(
               "ReplaceNameTxt", GetType(String), GetType(BatchFindReplaceOptSet))
    Public Property ReplaceNameTxt As String
        Get
            Return GetValue(ReplaceNameTxtProperty)
        End Get
        Set(value As String)
            SetValue(ReplaceNameTxtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DialogResult True signals the caller to run the find and replace with the selections above;
    ''' any other way of closing leaves DialogResult unset.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' With DataContext set to Me, every binding in the XAML resolves against the dependency
    ''' properties declared in this class.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
