Imports System.Windows
Imports GarbeRen.Acad.Common.Models

Namespace Views
''' <summary>
''' Edits a poly option's conditions (one PolyOptCtrl per condition) and its Stretch flag. The
''' caller saves PolyOpt when the window returns True.
''' </summary>
Public Class EditPolyOpt

    ''' <summary>
    ''' The project's garberen.xml; PolyOptCtrl reads it for the rule builder.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly PolyOptProperty As DependencyProperty = DependencyProperty.Register(
               "PolyOpt", GetType(PolyOpt), GetType(EditPolyOpt))
    Public Property PolyOpt As PolyOpt
        Get
            Return GetValue(PolyOptProperty)
        End Get
        Set(value As PolyOpt)
            SetValue(PolyOptProperty, value)
        End Set
    End Property

    Private Sub AddCondition_Click(sender As Object, e As RoutedEventArgs)
        PolyOpt.Conditions.Add(New PolyOptCond(PolyOpt, ""))
    End Sub

    Private Sub RemoveCondition_Click(sender As Object, e As RoutedEventArgs)
        If lbConditions.SelectedItem IsNot Nothing Then PolyOpt.Conditions.Remove(lbConditions.SelectedItem)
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
