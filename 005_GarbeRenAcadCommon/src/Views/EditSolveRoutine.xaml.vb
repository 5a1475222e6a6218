Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Edits tmpSolveRoutine, a copy of the routine (or a new one). OriginalSolveRoutine is the routine
''' being edited, Nothing for a new one. The caller saves tmpSolveRoutine when the window returns
''' True.
''' </summary>
Public Class EditSolveRoutine

    Public lspecFile As String
    Public OriginalSolveRoutine As AcadSolveRoutine

    Public Shared ReadOnly tmpSolveRoutineProperty As DependencyProperty = DependencyProperty.Register(
               "tmpSolveRoutine", GetType(AcadSolveRoutine), GetType(EditSolveRoutine))
    Public Property tmpSolveRoutine As AcadSolveRoutine
        Get
            Return GetValue(tmpSolveRoutineProperty)
        End Get
        Set(value As AcadSolveRoutine)
            SetValue(tmpSolveRoutineProperty, value)
        End Set
    End Property

    Public ReadOnly Property TriggerValues As Array = [Enum].GetValues(GetType(AcadSolveRoutine.SolveRoutineTrigger))
    Public ReadOnly Property ActionValues As Array = [Enum].GetValues(GetType(AcadSolveRoutine.SolveRoutineAction))

    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim rb As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
        rb.Rule = New OptRule(lspecFile, tmpSolveRoutine.Rule)
        rb.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb) Then tmpSolveRoutine.Rule = rb.Rule.GetRuleString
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
