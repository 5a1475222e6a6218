Imports GarbeRen.Common
Imports GarbeRen.Common.Models

''' <summary>
''' Option rules: OptionRule.SolveRule with the Evaluator, OptRule parsing and checking, and the
''' WPF-free parts of EvalSelections.
''' </summary>
Public Class CommonRuleTests

    <Theory>
    <InlineData("A", True)>
    <InlineData("B", False)>
    <InlineData("not B", True)>
    <InlineData("! A", False)>
    <InlineData("A and G2", True)>
    <InlineData("A  and G2 ", True)>
    <InlineData("a AND b", False)>
    <InlineData("B or G2", True)>
    <InlineData("B or A and not G2", False)>
    <InlineData("( B or A ) and not ( B )", True)>
    <InlineData("UNKNOWN", False)>
    <InlineData("", True)>
    <InlineData("always", True)>
    <InlineData("A and", False)>
    <InlineData("( A", False)>
    Public Sub SolveRuleAgainstSelection(rule As String, expected As Boolean)
        ' Each rule in the data is solved against just these two selected codes, A and G2.
        Dim sel As New List(Of OptSel) From {New OptSel("A"), New OptSel("G2")}
        ' By the data, an empty rule and "always" are true, an unknown code is false, extra spaces
        ' are tolerated, and malformed rules such as "A and" or "( A" give False instead of
        ' throwing.
        Assert.Equal(expected, OptionRule.SolveRule(sel, rule))
    End Sub

    <Fact>
    Public Sub EvaluatorRejectsUnknownText()
        ' xor is not accepted, so Eval throws FormatException rather than returning a result.
        Assert.Throws(Of FormatException)(Function() New Evaluator().Eval("1=1 xor 0=1"))
    End Sub

    <Fact>
    Public Sub OptRuleParsesAndValidates()
        Dim f As String = CommonXmlTests.SpecWithOptions()
        ' Codes and keywords come back upper-cased, and ! is spelled out as NOT.
        Assert.Equal("A AND NOT ( G2 OR ELEV )", New OptRule(f, "a and ! ( g2 or elev )").GetRuleString)
        ' ValidRule returns Nothing for a valid rule. Otherwise its DisplayText names the
        ' offending part: an unknown code, a code with no operator before it, or an unclosed
        ' bracket.
        Assert.Null(New OptRule(f, "A and not ( G2 or ELEV )").ValidRule(f))
        Assert.Equal("ZZ", New OptRule(f, "A or ZZ").ValidRule(f).DisplayText)
        Assert.Equal("G2", New OptRule(f, "A G2").ValidRule(f).DisplayText)
        Assert.Equal("(", New OptRule(f, "( A").ValidRule(f).DisplayText)
    End Sub

    <Fact>
    Public Sub EvalSelectionsFollowsRulesAndDefaults()
        Dim ogs = GarbeRenXml.GetOptGroups(CommonXmlTests.SpecWithOptions())
        Dim sel = Function(code As String) ogs.SelectMany(Function(og) og.OptSels).Single(Function(os) os.Code = code)
        ' Elevation's default A becomes selected.
        EvalSelections.EvalDefaultSels(ogs)
        Assert.True(sel("A").IsSelected)
        sel("G2").IsSelected = True
        EvalSelections.EvalOptSels(ogs, False)
        ' With A and G2 selected, Garage (rule A) and G2 are enabled, while G3 (rule "not A") is
        ' not.
        Assert.Equal({True, True, False}, {ogs(1).IsEnabled, sel("G2").IsEnabled, sel("G3").IsEnabled})
        ' picking B clears A in the single-choice group, which disables Garage (rule "A")
        sel("B").IsSelected = True
        EvalSelections.EvalMultiSel(sel("B"))
        EvalSelections.EvalOptSels(ogs, False)
        EvalSelections.EvalDefaultSels(ogs)
        ' EvalDefaultSels does not restore A once B is selected, and G2 is expected to end
        ' unselected after its group is disabled.
        Assert.Equal({False, True, False, False}, {sel("A").IsSelected, sel("B").IsSelected, ogs(1).IsEnabled, sel("G2").IsSelected})
    End Sub

End Class
