Imports System.Windows
Imports GarbeRen.Acad.Common.Models

Namespace Views
''' <summary>
''' Edits a text option: per condition the rule, replacement text (TextOptCtrl), prefix and
''' suffix. The caller saves EditOpt when the window returns True.
''' </summary>
Public Class EditTextOpt

    ''' <summary>
    ''' The project's garberen.xml; TextOptCtrl reads it for the rule builder.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register(
               "EditOpt", GetType(TextOpt), GetType(EditTextOpt))
    Public Property EditOpt As TextOpt
        Get
            Return GetValue(EditOptProperty)
        End Get
        Set(value As TextOpt)
            SetValue(EditOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register(
               "SelEntCount", GetType(Integer), GetType(EditTextOpt))
    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property

    Private Sub AddCondition_Click(sender As Object, e As RoutedEventArgs)
        EditOpt.Conditions.Add(New TextOptCond(EditOpt, ""))
    End Sub

    Private Sub RemoveCondition_Click(sender As Object, e As RoutedEventArgs)
        If lbConditions.SelectedItem IsNot Nothing Then EditOpt.Conditions.Remove(lbConditions.SelectedItem)
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
