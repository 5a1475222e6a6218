' Models a condition over option codes as an ordered list of RulePart tokens. Each constructor
' splits a rule string at whitespace and classifies every token as AND/OR, NOT, a parenthesis or
' an option code. Option codes are resolved against the option selections and groups that
' GarbeRenXml finds, from a spec file path or an already loaded XDocument. GetRuleString turns
' Parts back into text, and ValidRule returns the first part that breaks the grammar, or Nothing
' when every check passes. The string and XDocument overloads of each run the same steps and
' differ only in what they pass to GarbeRenXml.
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Namespace Models
Public Class OptRule : Inherits DependencyObject
    ''' <summary>
    ''' The registration has no default value, so every constructor assigns a new empty collection;
    ''' GetRuleString and ValidRule iterate Parts directly and rely on it being set.
    ''' </summary>
    Public Shared PartsProperty As DependencyProperty = DependencyProperty.Register("Parts", GetType(ObservableCollection(Of RulePart)), GetType(OptRule))

    Public Property Parts As ObservableCollection(Of RulePart)
        Get
            Return GetValue(PartsProperty)
        End Get
        Set(value As ObservableCollection(Of RulePart))
            SetValue(PartsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Joins each part's DisplayText with single spaces, and the counter keeps a space off the
    ''' front. Parts NOT, (, A, ) yield "NOT ( A )", and an empty Parts gives an empty string.
    ''' </summary>
    Public Function GetRuleString() As String
        Dim str As String = ""
        Dim i As Integer = 1
        For Each prt As RulePart In Parts
            If i > 1 Then
                str += " "
            End If
            str += prt.DisplayText
            i += 1
        Next

        Return str
    End Function


    ''' <summary>
    ''' Checks run in a fixed order and the first failure wins: unknown codes, equal neighbouring
    ''' types, disallowed successors, unequal parenthesis counts, then the first and last parts.
    ''' With A and B known, NOT ( A OR B ) has no equal neighbours, every successor is allowed, one
    ''' ( matches one ), and it starts with NOT and ends with ), so the result is Nothing. For A
    ''' AND, only the final step fails and returns the AND part.
    ''' </summary>
    Public Function ValidRule(ByVal lspecfile As String) As RulePart
        ' An empty rule returns Nothing here, so it counts as valid.
        If Parts.Count < 1 Then
            Return Nothing
        End If

        Dim optSels As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OptSel).ToList
        If optSels.Count > 0 Then
            For Each prt As RulePart In optSels
                ' ALWAYS, NEVER and MIRROR, in any case, need no lookup. Any other code must match
                ' an option selection or, failing that, an option group, or its part is returned.
                If prt.OptSel.Code.ToLower = "always" Or prt.OptSel.Code.ToLower = "never" Or prt.OptSel.Code.ToLower = "mirror" Then
                Else
                    If GarbeRenXml.GetOptSel(lspecfile, New OptSel(prt.OptSel.Code), True) Is Nothing Then
                        If GarbeRenXml.GetOptGroupByCode(lspecfile, prt.OptSel.Code, True) Is Nothing Then
                            Return prt
                        End If
                    End If
                End If
            Next
        Else
            ' A rule with no option code at all is rejected by flagging its first part; for ( )
            ' the ( is returned.
            Return Parts(0)
        End If

        ' pPart starts as Nothing, so the first part has no predecessor. Two neighbours of the
        ' same type fail unless the earlier one is a parenthesis: A B flags B, NOT NOT flags the
        ' second NOT, and ( ( passes.
        Dim pPart As RulePart
        For Each prt As RulePart In Parts
            If pPart IsNot Nothing Then
                If pPart.PartType <> RulePart.RulePartType.OpenParen And pPart.PartType <> RulePart.RulePartType.CloseParen Then
                    If pPart.PartType = prt.PartType Then
                        Return prt
                    End If
                End If
            End If

            pPart = prt
        Next

        ' Reset so this pass does not compare the first part with the last part left over from the
        ' loop above.
        pPart = Nothing
        For Each prt As RulePart In Parts
            If pPart IsNot Nothing Then
                ' Allowed successors: after ( come (, NOT or a code; after ) come ) or AND/OR;
                ' after NOT come ( or a code; after AND/OR come (, NOT or a code; after a code
                ' come ) or AND/OR. The later part of a disallowed pair is returned, so ( AND
                ' flags the AND.
                If pPart.PartType = RulePart.RulePartType.OpenParen Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.Neg And prt.PartType <> RulePart.RulePartType.OptSel Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.CloseParen Then
                    If prt.PartType <> RulePart.RulePartType.CloseParen And prt.PartType <> RulePart.RulePartType.Oper Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.Neg Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.OptSel Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.Oper Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.OptSel And prt.PartType <> RulePart.RulePartType.Neg Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.OptSel Then
                    If prt.PartType <> RulePart.RulePartType.CloseParen And prt.PartType <> RulePart.RulePartType.Oper Then
                        Return prt
                    End If
                End If
            End If

            pPart = prt
        Next

        ' Only the totals of ( and ) are compared here, not their positions.
        Dim openParens As IEnumerable(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OpenParen)
        Dim closeParens As IEnumerable(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.CloseParen)

        ' On a mismatch the first ( is flagged when any exists, otherwise the first ). For ( A
        ' there is one ( and no ), so the ( is returned.
        If openParens.Count <> closeParens.Count Then
            If openParens.Count > 0 Then
                Return openParens(0)
            Else
                Return closeParens(0)
            End If
        End If

        ' A rule must start with NOT, ( or a code and, once that holds, end with a code or ). AND
        ' A flags the leading AND, and A AND flags the trailing AND.
        Dim firstPart As RulePart = Parts(0)
        If firstPart.PartType <> RulePart.RulePartType.Neg And firstPart.PartType <> RulePart.RulePartType.OpenParen And firstPart.PartType <> RulePart.RulePartType.OptSel Then
            Return firstPart

        Else
            Dim lastPart As RulePart = Parts(Parts.Count - 1)
            If lastPart.PartType <> RulePart.RulePartType.OptSel And lastPart.PartType <> RulePart.RulePartType.CloseParen Then
                Return lastPart
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same checks, in the same order, as the spec file overload, with option codes looked up in
    ''' the given XDocument instead.
    ''' </summary>
    Public Function ValidRule(ByVal xdoc As XDocument) As RulePart
        If Parts.Count < 1 Then
            Return Nothing
        End If

        Dim optSels As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OptSel).ToList
        If optSels.Count > 0 Then
            For Each prt As RulePart In optSels
                If prt.OptSel.Code.ToLower = "always" Or prt.OptSel.Code.ToLower = "never" Or prt.OptSel.Code.ToLower = "mirror" Then
                Else
                    If GarbeRenXml.GetOptSel(xdoc, New OptSel(prt.OptSel.Code), True) Is Nothing Then
                        If GarbeRenXml.GetOptGroupByCode(xdoc, prt.OptSel.Code, True) Is Nothing Then
                            Return prt
                        End If
                    End If
                End If
            Next
        Else
            Return Parts(0)
        End If

        Dim pPart As RulePart
        For Each prt As RulePart In Parts
            If pPart IsNot Nothing Then
                If pPart.PartType <> RulePart.RulePartType.OpenParen And pPart.PartType <> RulePart.RulePartType.CloseParen Then
                    If pPart.PartType = prt.PartType Then
                        Return prt
                    End If
                End If
            End If

            pPart = prt
        Next

        pPart = Nothing
        For Each prt As RulePart In Parts
            If pPart IsNot Nothing Then
                If pPart.PartType = RulePart.RulePartType.OpenParen Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.Neg And prt.PartType <> RulePart.RulePartType.OptSel Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.CloseParen Then
                    If prt.PartType <> RulePart.RulePartType.CloseParen And prt.PartType <> RulePart.RulePartType.Oper Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.Neg Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.OptSel Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.Oper Then
                    If prt.PartType <> RulePart.RulePartType.OpenParen And prt.PartType <> RulePart.RulePartType.OptSel And prt.PartType <> RulePart.RulePartType.Neg Then
                        Return prt
                    End If

                ElseIf pPart.PartType = RulePart.RulePartType.OptSel Then
                    If prt.PartType <> RulePart.RulePartType.CloseParen And prt.PartType <> RulePart.RulePartType.Oper Then
                        Return prt
                    End If
                End If
            End If

            pPart = prt
        Next

        Dim openParens As IEnumerable(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OpenParen)
        Dim closeParens As IEnumerable(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.CloseParen)

        If openParens.Count <> closeParens.Count Then
            If openParens.Count > 0 Then
                Return openParens(0)
            Else
                Return closeParens(0)
            End If
        End If

        Dim firstPart As RulePart = Parts(0)
        If firstPart.PartType <> RulePart.RulePartType.Neg And firstPart.PartType <> RulePart.RulePartType.OpenParen And firstPart.PartType <> RulePart.RulePartType.OptSel Then
            Return firstPart

        Else
            Dim lastPart As RulePart = Parts(Parts.Count - 1)
            If lastPart.PartType <> RulePart.RulePartType.OptSel And lastPart.PartType <> RulePart.RulePartType.CloseParen Then
                Return lastPart
            End If
        End If

        Return Nothing
    End Function


    Public Sub New()
        Parts = New ObservableCollection(Of RulePart)
    End Sub

    ''' <summary>
    ''' A Nothing or empty rule leaves Parts empty. Keywords match in any case and are shown in
    ''' upper case.
    ''' </summary>
    Public Sub New(ByVal lspecFile As String, ByVal rule As String)
        Parts = New ObservableCollection(Of RulePart)

        If Not String.IsNullOrEmpty(rule) Then
            rule = rule.Trim

            ' Split with no arguments breaks at every whitespace character, so parentheses must
            ' stand apart: (A becomes one code token, not a parenthesis and a code. Two spaces in
            ' a row give an empty token, which reaches the final branch.
            Dim tokens() As String = rule.Split
            For Each t As String In tokens
                Dim prt As New RulePart

                If t.ToLower = "and" Or t.ToLower = "or" Then
                    prt.PartType = RulePart.RulePartType.Oper

                    If t.ToLower = "and" Then
                        prt.DisplayText = "AND"
                    ElseIf t.ToLower = "or" Then
                        prt.DisplayText = "OR"
                    End If

                ElseIf t.ToLower = "not" Or t = "!" Then
                    ' ! is accepted as a synonym for NOT and shown as NOT.
                    prt.PartType = RulePart.RulePartType.Neg
                    prt.DisplayText = "NOT"

                ElseIf t = "(" Then
                    prt.PartType = RulePart.RulePartType.OpenParen
                    prt.DisplayText = "("

                ElseIf t = ")" Then
                    prt.PartType = RulePart.RulePartType.CloseParen
                    prt.DisplayText = ")"

                ElseIf t.ToLower = "always" Or t.ToLower = "never" Or t.ToLower = "mirror" Then
                    ' These three codes are not looked up; they get an upper-case code and an
                    ' empty name, so mirror becomes MIRROR.
                    prt.PartType = RulePart.RulePartType.OptSel
                    prt.OptSel = New OptSel(t.ToUpper, "")
                    prt.DisplayText = t.ToUpper

                Else
                    prt.PartType = RulePart.RulePartType.OptSel
                    ' An option selection is searched first, then a group with the same code. The
                    ' matched entry's Code, not the token as typed, becomes the display text.
                    Dim os As OptSel = GarbeRenXml.GetOptSel(lspecFile, New OptSel(t), True)
                    If os Is Nothing Then
                        'install rules are case insensitive...in order to validate the rule the case must match
                        Dim grp As OptGroup = GarbeRenXml.GetOptGroupByCode(lspecFile, t, True)
                        If grp Is Nothing Then
                            ' An unresolved token is kept as typed; ValidRule later returns this
                            ' part because both of its lookups fail for it as well.
                            prt.OptSel = New OptSel(t)
                            prt.DisplayText = t
                        Else
                            ' For a group match only the group's Code is carried, in a new OptSel
                            ' with an empty name.
                            prt.OptSel = New OptSel(grp.Code)
                            prt.DisplayText = grp.Code
                        End If
                    Else
                        prt.OptSel = os
                        prt.DisplayText = os.Code
                    End If
                End If

                Parts.Add(prt)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tokenizes exactly like the spec file constructor, but resolves codes against the given
    ''' XDocument.
    ''' </summary>
    Public Sub New(ByVal xdoc As XDocument, ByVal rule As String)
        Parts = New ObservableCollection(Of RulePart)

        If Not String.IsNullOrEmpty(rule) Then
            rule = rule.Trim

            Dim tokens() As String = rule.Split
            For Each t As String In tokens
                Dim prt As New RulePart

                If t.ToLower = "and" Or t.ToLower = "or" Then
                    prt.PartType = RulePart.RulePartType.Oper

                    If t.ToLower = "and" Then
                        prt.DisplayText = "AND"
                    ElseIf t.ToLower = "or" Then
                        prt.DisplayText = "OR"
                    End If

                ElseIf t.ToLower = "not" Or t = "!" Then
                    prt.PartType = RulePart.RulePartType.Neg
                    prt.DisplayText = "NOT"

                ElseIf t = "(" Then
                    prt.PartType = RulePart.RulePartType.OpenParen
                    prt.DisplayText = "("

                ElseIf t = ")" Then
                    prt.PartType = RulePart.RulePartType.CloseParen
                    prt.DisplayText = ")"

                ElseIf t.ToLower = "always" Or t.ToLower = "never" Or t.ToLower = "mirror" Then
                    prt.PartType = RulePart.RulePartType.OptSel
                    prt.OptSel = New OptSel(t.ToUpper, "")
                    prt.DisplayText = t.ToUpper

                Else
                    prt.PartType = RulePart.RulePartType.OptSel
                    Dim os As OptSel = GarbeRenXml.GetOptSel(xdoc, New OptSel(t), True)
                    If os Is Nothing Then
                        'install rules are case insensitive...in order to validate the rule the case must match
                        Dim grp As OptGroup = GarbeRenXml.GetOptGroupByCode(xdoc, t, True)
                        If grp Is Nothing Then
                            prt.OptSel = New OptSel(t)
                            prt.DisplayText = t
                        Else
                            prt.OptSel = New OptSel(grp.Code)
                            prt.DisplayText = grp.Code
                        End If
                    Else
                        prt.OptSel = os
                        prt.DisplayText = os.Code
                    End If
                End If

                Parts.Add(prt)
            Next
        End If
    End Sub
End Class
End Namespace
