' Drives option selection for a checkbox-based option form: a clicked checkbox enforces single
' selection within its group, then group and option rules are re-evaluated against what is
' currently selected. Rule failures disable the group or option and clear its selection, and
' evaluation restarts after each clear because rule inputs changed. Required enabled groups with
' nothing selected fall back to their default choice, both before and after the rule pass. Saved
' selections can also be loaded from a file by matching option codes.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports GarbeRen.Common.Models

Public Module EvalSelections
    Public Sub EvalOptions(sender As Object, OptGroups As ObservableCollection(Of OptGroup), Mirror As Boolean)
        If sender IsNot Nothing Then
            ' The sender must be a CheckBox whose Tag holds its OptSel.
            Dim cb As CheckBox = sender
            Dim os As OptSel = cb.Tag
            EvalMultiSel(os)
        End If
        EvalDefaultSels(OptGroups)
        EvalOptSels(OptGroups, Mirror)
        ' Applied again because the rule pass may have cleared the only selection in a required
        ' group.
        EvalDefaultSels(OptGroups)

    End Sub

    ''' <summary>
    ''' Only a newly selected option in a single-select group clears its siblings; deselecting
    ''' changes nothing else.
    ''' </summary>
    Public Sub EvalMultiSel(ByRef os As OptSel)
        If os.OptGroup.MultiSel = False Then
            If os.IsSelected = True Then
                For Each tmpOS In os.OptGroup.OptSels
                    If tmpOS IsNot os Then
                        tmpOS.IsSelected = False
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub EvalDefaultSels(ByRef OptGroups As ObservableCollection(Of OptGroup))
        Dim tmpOGs As List(Of OptGroup) = (From og In OptGroups Where og.RequireSel = True And og.IsEnabled = True).ToList
        For Each og In tmpOGs
            If og.DefaultSel Is Nothing Then Continue For
            Dim OSs As List(Of OptSel) = (From os In og.OptSels Where os.IsSelected = True).ToList
            ' Groups without a DefaultSel were skipped above, so they can stay empty.
            If OSs.Count < 1 Then og.DefaultSel.IsSelected = True
        Next
    End Sub

    Public Sub EvalOptSels(ByRef OptGroups As ObservableCollection(Of OptGroup), Mirror As Boolean)
        If OptGroups Is Nothing Then Return
        Do
            Dim SelOpts As New List(Of OptSel)
            For Each og In OptGroups
                For Each os In og.GetSelOpts
                    SelOpts.Add(os)
                Next
                ' The MIRROR and ALWAYS pseudo-options are added once per group, so rules can test
                ' for them like real selections.
                If Mirror = True Then SelOpts.Add(New OptSel("MIRROR", ""))
                SelOpts.Add(New OptSel("ALWAYS", ""))
            Next

            For Each og In OptGroups
                If String.IsNullOrEmpty(og.Rule) Then
                    og.IsEnabled = True
                Else
                    If OptionRule.SolveRule(SelOpts, og.Rule) Then
                        og.IsEnabled = True
                    Else
                        og.IsEnabled = False
                        For Each os In og.OptSels
                            os.IsEnabled = False
                            If os.IsSelected = True Then
                                os.IsSelected = False
                                ' Restarts with a rebuilt selection list; each restart clears one
                                ' selection, so the loop ends.
                                Continue Do
                            End If
                        Next
                    End If
                End If

            Next

            ' Options in groups disabled above stay disabled and are not re-checked here.
            Dim tmpOGs As IEnumerable(Of OptGroup) = (From tmpOG In OptGroups Where tmpOG.IsEnabled = True)

            For Each og In tmpOGs
                For Each os In og.OptSels
                    If String.IsNullOrEmpty(os.Rule) Then
                        os.IsEnabled = True
                    Else
                        If OptionRule.SolveRule(SelOpts, os.Rule) Then
                            os.IsEnabled = True
                        Else
                            os.IsEnabled = False
                            If os.IsSelected = True Then
                                os.IsSelected = False
                                Continue Do
                            End If
                        End If
                    End If
                Next
            Next

            Return

        Loop

    End Sub

    Public Sub LoadUserOptSels(lspecfile As String, ByRef OptGroups As ObservableCollection(Of OptGroup))
        Dim SelOpts As List(Of OptSel) = GarbeRenXml.GetUserOptSels(lspecfile)
        ' An empty saved list leaves current selections untouched; otherwise each option is
        ' selected exactly when its Code appears in the list.
        If SelOpts.Count > 0 Then
            For Each og In OptGroups
                For Each os In og.OptSels
                    Dim tmpOSs = (From tmpOS In SelOpts Where tmpOS.Code = os.Code)
                    If tmpOSs.Count > 0 Then
                        os.IsSelected = True
                    Else
                        os.IsSelected = False
                    End If
                Next
            Next
        End If
    End Sub

End Module
