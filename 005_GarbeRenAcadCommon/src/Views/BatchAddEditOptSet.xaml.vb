Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Picks the option (SelOptSel) that a batch edit adds to or removes from the chosen option sets.
''' </summary>
Public Class BatchAddEditOptSet

    ''' <summary>
    ''' OptSels holds the options the user can choose from; because the constructor sets DataContext
    ''' to Me, the XAML binds to this and the other dependency properties by their registered names.
    ''' </summary>
    Public Shared ReadOnly OptSelsProperty As DependencyProperty = DependencyProperty.Register(
               "OptSels", GetType(ObservableCollection(Of OptSel)), GetType(BatchAddEditOptSet))
    Public Property OptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(OptSelsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(OptSelsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelOptSel stays Nothing until the user picks an option; the window sets no default and does
    ''' not check for one before OK.
    ''' </summary>
    Public Shared ReadOnly SelOptSelProperty As DependencyProperty = DependencyProperty.Register(
               "SelOptSel", GetType(OptSel), GetType(BatchAddEditOptSet))
    Public Property SelOptSel As OptSel
        Get
            Return GetValue(SelOptSelProperty)
        End Get
        Set(value As OptSel)
            SetValue(SelOptSelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AutoCode with CodeTxt, and AutoName with NameTxt, are only held here for the bindings and
    ''' for the caller to read after the window closes; no code in this window reads or changes
    ''' them.
    ''' </summary>
    Public Shared ReadOnly AutoCodeProperty As DependencyProperty = DependencyProperty.Register(
               "AutoCode", GetType(Boolean), GetType(BatchAddEditOptSet))
    Public Property AutoCode As Boolean
        Get
            Return GetValue(AutoCodeProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoCodeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CodeTxtProperty As DependencyProperty = DependencyProperty.Register(
               "CodeTxt", GetType(String), GetType(BatchAddEditOptSet))
    Public Property CodeTxt As String
        Get
            Return GetValue(CodeTxtProperty)
        End Get
        Set(value As String)
            SetValue(CodeTxtProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoNameProperty As DependencyProperty = DependencyProperty.Register(
               "AutoName", GetType(Boolean), GetType(BatchAddEditOptSet))
    Public Property AutoName As Boolean
        Get
            Return GetValue(AutoNameProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly NameTxtProperty As DependencyProperty = DependencyProperty.Register(
               "NameTxt", GetType(String), GetType(BatchAddEditOptSet))
    Public Property NameTxt As String
        Get
            Return GetValue(NameTxtProperty)
        End Get
        Set(value As String)
            SetValue(NameTxtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Setting DialogResult to True is what makes the modal call return True, so the caller knows
    ''' to go ahead with the batch edit; closing the window any other way leaves it unset.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' DataContext is the window itself, so bindings reach OptSels, SelOptSel and the text and flag
    ''' properties without a separate view model.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
