''' <summary>
''' Evaluates the rule text OptionRule.SolveRule builds: space-separated "1=1" (true), "0=1"
''' (false), "not", "and", "or", "(" and ")". NOT binds tighter than AND, AND tighter than OR.
''' Anything else throws.
''' </summary>
Public Class Evaluator
    Private _Tokens As String()
    Private _Pos As Integer

    Public Function Eval(ByVal expr As String) As Boolean
        _Tokens = expr.ToLower.Split({" "c, vbTab, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        _Pos = 0
        Dim res As Boolean = ParseOr()
        If _Pos < _Tokens.Length Then Throw New FormatException("Unexpected '" & _Tokens(_Pos) & "'.")
        Return res
    End Function

    Private Function ParseOr() As Boolean
        Dim res As Boolean = ParseAnd()
        Do While NextIs("or")
            _Pos += 1
            ' Both sides are parsed, so a malformed right side throws even when the left is true.
            Dim rgt As Boolean = ParseAnd()
            res = res Or rgt
        Loop
        Return res
    End Function

    Private Function ParseAnd() As Boolean
        Dim res As Boolean = ParseNot()
        Do While NextIs("and")
            _Pos += 1
            Dim rgt As Boolean = ParseNot()
            res = res And rgt
        Loop
        Return res
    End Function

    Private Function ParseNot() As Boolean
        If _Pos >= _Tokens.Length Then Throw New FormatException("Unexpected end of rule.")
        Dim tkn As String = _Tokens(_Pos)
        _Pos += 1
        Select Case tkn
            Case "not"
                Return Not ParseNot()
            Case "("
                Dim res As Boolean = ParseOr()
                If Not NextIs(")") Then Throw New FormatException("Missing ')'.")
                _Pos += 1
                Return res
            Case "1=1"
                Return True
            Case "0=1"
                Return False
        End Select
        Throw New FormatException("Unexpected '" & tkn & "'.")
    End Function

    Private Function NextIs(ByVal tkn As String) As Boolean
        Return _Pos < _Tokens.Length AndAlso _Tokens(_Pos) = tkn
    End Function
End Class
