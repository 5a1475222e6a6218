''' <summary>
''' Decides whether a rule holds for the selected options by rewriting it into a comparison
''' expression for Evaluator. SolveRule lowercases and space-pads the rule, turns "!" into "not" and
''' "always" into 1=1, swaps each selected code for 1=1 and any other word except not, and, or,
''' parentheses for 0=1. An empty rule becomes 1=1, and any exception from Eval yields False.
''' Example: "A and ! B" with A selected becomes " 1=1 and not 0=1 ".
''' </summary>
Public Module OptionRule
    Public Function SolveRule(ByVal OptSels As List(Of GarbeRen.Common.Models.OptSel), ByVal OptRule As String) As Boolean
        If String.IsNullOrEmpty(OptRule) Then OptRule = "1=1"
        OptRule = " " & OptRule.ToLower & " "
        OptRule = Replace(OptRule, " ! ", " not ")
        OptRule = Replace(OptRule, " always ", " 1=1 ")
        For Each os As Models.OptSel In OptSels
            OptRule = Replace(OptRule, " " & os.Code.ToLower & " ", " 1=1 ")
        Next
        Dim ORS() As String = OptRule.Split(" ")
        For Each s As String In ORS
            If Not s = "" And Not s = "not" And Not s = "(" And Not s = ")" And Not s = "and" And Not s = "or" And Not s = "1=1" Then
                OptRule = Replace(OptRule, " " & s & " ", " 0=1 ")
            End If
        Next
        Dim ev As New Evaluator
        Dim res As Boolean
        Try
            res = ev.Eval(OptRule)
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function
End Module
