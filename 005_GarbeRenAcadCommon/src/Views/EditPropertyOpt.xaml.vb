Imports System.Windows
Imports GarbeRen.Acad.Common.Models

Namespace Views
''' <summary>
''' Edits a property option: per condition the property (from PropertyOpt.Properties), the rule
''' and the value (PropertyOptCtrl). The caller saves PropertyOpt when the window returns True.
''' </summary>
Public Class EditPropertyOpt

    ''' <summary>
    ''' The project's garberen.xml; PropertyOptCtrl reads it for the rule builder.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly PropertyOptProperty As DependencyProperty = DependencyProperty.Register(
               "PropertyOpt", GetType(PropertyOpt), GetType(EditPropertyOpt))
    Public Property PropertyOpt As PropertyOpt
        Get
            Return GetValue(PropertyOptProperty)
        End Get
        Set(value As PropertyOpt)
            SetValue(PropertyOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register(
               "SelEntCount", GetType(Integer), GetType(EditPropertyOpt))
    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property

    Private Sub AddCondition_Click(sender As Object, e As RoutedEventArgs)
        PropertyOpt.Conditions.Add(New PropertyOptCond(PropertyOpt, ""))
    End Sub

    Private Sub RemoveCondition_Click(sender As Object, e As RoutedEventArgs)
        If lbConditions.SelectedItem IsNot Nothing Then PropertyOpt.Conditions.Remove(lbConditions.SelectedItem)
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
