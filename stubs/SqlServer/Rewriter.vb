' Stand-in for SQL Server: the T-SQL dialect, rewritten token by token into PostgreSQL statements.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Turns a T-SQL batch into PostgreSQL text. Tokenize splits the text into Tok values. RewriteBatch
''' then substitutes parameters and SET variables, splits at top-level semicolons and builds
''' ExecUnit items in order. RewriteExpr and Scope rewrite each statement's tokens before Emit joins
''' them back into text. An EXEC with OUTPUT arguments stays pending until a following SELECT of
''' those variables, or until the next statement flushes it as a plain call.
''' </summary>
Public Enum TK
    Word
    Quoted
    Str
    Num
    Var
    Op
    LPar
    RPar
    Comma
    Semi
    Dot
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sub New(k As TK, t As String)
        Kind = k : Text = t
    End Sub
    Public Function IsWord(w As String) As Boolean
        Return Kind = TK.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>One piece of work for the session: a statement to run, or IF (cond) then-unit ELSE else-unit.</summary>
Public Class ExecUnit
    Public Sql As String
    Public Discard As Boolean          ' EXEC of a procedure: run it, send no result set
    Public Verb As String = ""         ' INSERT / UPDATE / DELETE / SELECT ...
    Public CondSql As String           ' set for IF units
    Public ThenUnit As ExecUnit
    Public ElseUnit As ExecUnit
End Class

Public Class Rewriter
    ''' <summary>Column types of a table (lower-case name -> data_type), for '' into number columns.</summary>
    Public ColumnTypes As Func(Of String, Dictionary(Of String, String))

    Private Shared ReadOnly Stoppers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "AND", "OR", "THEN", "WHEN", "ELSE", "END", "ORDER", "GROUP", "HAVING", "UNION", "ESCAPE", "WHERE",
        "FROM", "INNER", "LEFT", "RIGHT", "JOIN", "ON", "AS", "IS", "NOT", "EXCEPT", "INTERSECT", "LIMIT", "CROSS", "FULL"}

    ' ---------------------------------------------------------------- tokenizer
    Public Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                i += 1
                r.Add(New Tok(TK.Str, "'" & ReadQuoted(sql, i, "'"c).Replace("'", "''") & "'"))
            ElseIf c = "["c OrElse c = """"c Then
                i += 1
                r.Add(New Tok(TK.Quoted, ReadQuoted(sql, i, If(c = "["c, "]"c, """"c))))
            ElseIf c = "$"c AndAlso Regex.IsMatch(sql.Substring(i), "^\$[A-Za-z_]*\$") Then
                ' PostgreSQL dollar-quoted body (DO / CREATE FUNCTION sent as-is)
                Dim tag = Regex.Match(sql.Substring(i), "^\$[A-Za-z_]*\$").Value
                Dim e = sql.IndexOf(tag, i + tag.Length, StringComparison.Ordinal)
                Dim stop_ = If(e < 0, n, e + tag.Length)
                r.Add(New Tok(TK.Str, sql.Substring(i, stop_ - i)))
                i = stop_
            ElseIf c = "@"c Then
                Dim s = i
                i += 1
                While i < n AndAlso (IsWordChar(sql(i)) OrElse sql(i) = "@"c) : i += 1 : End While
                r.Add(New Tok(TK.Var, sql.Substring(s, i - s)))
            ElseIf c = "#"c Then
                ' The # or ## marks are dropped and the name becomes a plain word, so nothing here
                ' makes it a temporary table as the prefix does in SQL Server.
                While i < n AndAlso sql(i) = "#"c : i += 1 : End While
                Dim s = i
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TK.Word, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c OrElse
                      ((sql(i) = "-"c OrElse sql(i) = "+"c) AndAlso (sql(i - 1) = "e"c OrElse sql(i - 1) = "E"c)))
                    i += 1
                End While
                r.Add(New Tok(TK.Num, sql.Substring(s, i - s)))
            ElseIf IsWordChar(c) Then
                Dim s = i
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TK.Word, sql.Substring(s, i - s)))
            ElseIf c = "("c Then
                r.Add(New Tok(TK.LPar, "(")) : i += 1
            ElseIf c = ")"c Then
                r.Add(New Tok(TK.RPar, ")")) : i += 1
            ElseIf c = ","c Then
                r.Add(New Tok(TK.Comma, ",")) : i += 1
            ElseIf c = ";"c Then
                r.Add(New Tok(TK.Semi, ";")) : i += 1
            ElseIf c = "."c Then
                r.Add(New Tok(TK.Dot, ".")) : i += 1
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "::" OrElse two = "||" Then
                    r.Add(New Tok(TK.Op, two)) : i += 2
                ElseIf two = "!<" Then
                    r.Add(New Tok(TK.Op, ">=")) : i += 2
                ElseIf two = "!>" Then
                    r.Add(New Tok(TK.Op, "<=")) : i += 2
                Else
                    r.Add(New Tok(TK.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ''' <summary>The text from i up to the closing mark, a doubled mark read as one; i is left after the closing mark.</summary>
    Private Shared Function ReadQuoted(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2
                Else
                    i += 1 : Exit While
                End If
            Else
                sb.Append(sql(i)) : i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c
    End Function

    Public Shared Function Emit(toks As IList(Of Tok)) As String
        Dim sb As New StringBuilder
        Dim prev As Tok = Nothing
        For Each t In toks
            Dim s = TokText(t)
            If prev IsNot Nothing AndAlso Not (t.Kind = TK.Comma OrElse t.Kind = TK.RPar OrElse t.Kind = TK.Dot OrElse
                    prev.Kind = TK.LPar OrElse prev.Kind = TK.Dot OrElse
                    (t.Kind = TK.LPar AndAlso (prev.Kind = TK.Word OrElse prev.Kind = TK.Quoted))) Then sb.Append(" "c)
            sb.Append(s)
            prev = t
        Next
        Return sb.ToString()
    End Function

    Private Shared Function TokText(t As Tok) As String
        If t.Kind <> TK.Quoted Then Return t.Text
        Dim simple = t.Text.Length > 0 AndAlso (Char.IsLetter(t.Text(0)) OrElse t.Text(0) = "_"c) AndAlso t.Text.All(Function(ch) IsWordChar(ch))
        Return """" & If(simple, t.Text.ToLowerInvariant(), t.Text).Replace("""", """""") & """"
    End Function

    ' ---------------------------------------------------------------- batch level
    ''' <summary>Rewrites one T-SQL batch (RPC parameters already known) into units to run in order.</summary>
    Public Function RewriteBatch(sql As String, params As Dictionary(Of String, String)) As List(Of ExecUnit)
        Dim toks = Tokenize(sql)
        ' @parameters -> literals; dbo. prefixes dropped
        Dim t2 As New List(Of Tok)
        For i = 0 To toks.Count - 1
            Dim t = toks(i)
            If t.Kind = TK.Var AndAlso params IsNot Nothing AndAlso params.ContainsKey(t.Text) Then
                t2.AddRange(Tokenize(params(t.Text)))
            ElseIf (t.IsWord("dbo") OrElse (t.Kind = TK.Quoted AndAlso t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase))) AndAlso
                    i + 1 < toks.Count AndAlso toks(i + 1).Kind = TK.Dot Then
                i += 1
                ' A three-part db.dbo.t keeps only t, so the database part is ignored, whereas SQL
                ' Server resolves the name in that database.
                If t2.Count > 0 AndAlso t2(t2.Count - 1).Kind = TK.Dot Then t2.RemoveAt(t2.Count - 1) : t2.RemoveAt(t2.Count - 1) ' db.dbo.
            Else
                t2.Add(t)
            End If
        Next
        Dim stmts = SplitTop(t2, Function(t) t.Kind = TK.Semi)
        Dim vars As New Dictionary(Of String, List(Of Tok))(StringComparer.OrdinalIgnoreCase)
        Dim units As New List(Of ExecUnit)
        Dim pendName As List(Of Tok) = Nothing, pendArgs As List(Of List(Of Tok)) = Nothing, pendOut As List(Of String) = Nothing
        For Each st In stmts
            If st.Count = 0 Then Continue For
            Dim first = st(0)
            ' DECLARE is dropped whole, so an initial value such as DECLARE @x int = 5 is lost and
            ' later uses of @x stay as they are, while SQL Server assigns that value.
            If first.IsWord("DECLARE") Then
                Continue For
            ElseIf first.IsWord("SET") Then
                ' Only SET @var = expr is kept, and its tokens are inlined at each later use. The
                ' expression is therefore evaluated at every use rather than once as in SQL
                ' Server, and other SET options such as NOCOUNT have no effect here.
                If st.Count > 2 AndAlso st(1).Kind = TK.Var AndAlso st(2).Text = "=" Then vars(st(1).Text) = st.GetRange(3, st.Count - 3)
                Continue For
            ElseIf first.IsWord("USE") OrElse first.IsWord("GO") OrElse first.IsWord("BEGIN") OrElse first.IsWord("COMMIT") OrElse first.IsWord("PRINT") Then
                Continue For
            ElseIf first.IsWord("EXEC") OrElse first.IsWord("EXECUTE") Then
                FlushPending(units, pendName, pendArgs, pendOut)
                Dim k = 1
                Dim name As New List(Of Tok)
                While k < st.Count AndAlso (st(k).Kind = TK.Word OrElse st(k).Kind = TK.Quoted OrElse st(k).Kind = TK.Dot)
                    If name.Count > 0 AndAlso st(k).Kind <> TK.Dot AndAlso name(name.Count - 1).Kind <> TK.Dot Then Exit While
                    name.Add(st(k)) : k += 1
                End While
                Dim args As New List(Of List(Of Tok)), outs As New List(Of String)
                For Each a In SplitTop(st.GetRange(k, st.Count - k), Function(t) t.Kind = TK.Comma)
                    If a.Count = 0 Then Continue For
                    If a.Count >= 3 AndAlso a(0).Kind = TK.Var AndAlso a(1).Text = "=" Then a = a.GetRange(2, a.Count - 2)
                    If a.Count = 2 AndAlso a(0).Kind = TK.Var AndAlso (a(1).IsWord("OUTPUT") OrElse a(1).IsWord("OUT")) Then
                        outs.Add(a(0).Text)
                    ElseIf a.Count = 1 AndAlso a(0).Kind = TK.Var Then
                        args.Add(If(vars.ContainsKey(a(0).Text), vars(a(0).Text), New List(Of Tok) From {New Tok(TK.Word, "NULL")}))
                    Else
                        args.Add(a)
                    End If
                Next
                pendName = name : pendArgs = args : pendOut = outs
                If outs.Count = 0 Then FlushPending(units, pendName, pendArgs, pendOut)
                Continue For
            ElseIf first.IsWord("SELECT") AndAlso pendOut IsNot Nothing AndAlso st.Count > 1 AndAlso st(1).Kind = TK.Var Then
                ' SELECT @a AS A, @b AS B after EXEC ... OUTPUT
                Dim items As New List(Of String)
                For Each it In SplitTop(st.GetRange(1, st.Count - 1), Function(t) t.Kind = TK.Comma)
                    Dim idx = pendOut.FindIndex(Function(o) o.Equals(it(0).Text, StringComparison.OrdinalIgnoreCase))
                    Dim aliasName = If(it.Count >= 3 AndAlso it(it.Count - 2).IsWord("AS"), it(it.Count - 1).Text,
                                   If(it.Count = 2, it(1).Text, it(0).Text.TrimStart("@"c)))
                    items.Add(If(idx >= 0, "t.c" & (idx + 1), "NULL") & " AS """ & aliasName.Replace("""", """""") & """")
                Next
                Dim cols = String.Join(", ", Enumerable.Range(1, pendOut.Count).Select(Function(x) "c" & x))
                units.Add(New ExecUnit With {.Verb = "SELECT",
                    .Sql = "SELECT " & String.Join(", ", items) & " FROM " & ProcCall(pendName, pendArgs) & " AS t(" & cols & ")"})
                pendName = Nothing : pendArgs = Nothing : pendOut = Nothing
                Continue For
            End If
            FlushPending(units, pendName, pendArgs, pendOut)
            ' remaining @variables that were SET in the batch are inlined
            Dim st2 As New List(Of Tok)
            For Each t In st
                If t.Kind = TK.Var AndAlso vars.ContainsKey(t.Text) Then st2.AddRange(vars(t.Text)) Else st2.Add(t)
            Next
            units.Add(StatementUnit(st2))
        Next
        FlushPending(units, pendName, pendArgs, pendOut)
        Return units
    End Function

    Private Function ProcCall(name As List(Of Tok), args As List(Of List(Of Tok))) As String
        Return Emit(name) & "(" & String.Join(", ", args.Select(Function(a) Emit(RewriteExpr(a)))) & ")"
    End Function

    Private Sub FlushPending(units As List(Of ExecUnit), ByRef name As List(Of Tok), ByRef args As List(Of List(Of Tok)), ByRef outs As List(Of String))
        If name Is Nothing Then Return
        units.Add(New ExecUnit With {.Sql = "SELECT " & ProcCall(name, args), .Discard = True, .Verb = "EXEC"})
        name = Nothing : args = Nothing : outs = Nothing
    End Sub

    Private Function StatementUnit(st As List(Of Tok)) As ExecUnit
        If st(0).IsWord("IF") Then
            ' IF [NOT] EXISTS (q) stmt [ELSE stmt]
            Dim k = 1
            If k < st.Count AndAlso st(k).IsWord("NOT") Then k += 1
            If k < st.Count AndAlso st(k).IsWord("EXISTS") AndAlso k + 1 < st.Count AndAlso st(k + 1).Kind = TK.LPar Then
                Dim close = MatchParen(st, k + 1)
                Dim cond = st.GetRange(1, close)
                Dim rest = st.GetRange(close + 1, st.Count - close - 1)
                Dim caseDepth = 0, depth = 0, elseAt = -1
                For j = 0 To rest.Count - 1
                    Dim t = rest(j)
                    If t.Kind = TK.LPar Then depth += 1
                    If t.Kind = TK.RPar Then depth -= 1
                    If depth = 0 AndAlso t.IsWord("CASE") Then caseDepth += 1
                    If depth = 0 AndAlso t.IsWord("END") Then caseDepth -= 1
                    If depth = 0 AndAlso caseDepth = 0 AndAlso t.IsWord("ELSE") Then elseAt = j : Exit For
                Next
                Dim u As New ExecUnit With {.CondSql = "SELECT CASE WHEN " & Emit(RewriteExpr(cond)) & " THEN 1 ELSE 0 END"}
                u.ThenUnit = StatementUnit(If(elseAt < 0, rest, rest.GetRange(0, elseAt)))
                If elseAt >= 0 Then u.ElseUnit = StatementUnit(rest.GetRange(elseAt + 1, rest.Count - elseAt - 1))
                u.Verb = u.ThenUnit.Verb
                Return u
            End If
        End If
        Dim verb = If(st(0).Kind = TK.Word, st(0).Text.ToUpperInvariant(), "")
        If verb = "UPDATE" Then st = UpdateFrom(st)
        If verb = "INSERT" OrElse verb = "UPDATE" Then st = EmptyToZero(st, verb)
        Return New ExecUnit With {.Sql = Emit(RewriteExpr(st)), .Verb = verb}
    End Function

    ' UPDATE a SET ... FROM t a INNER JOIN t2 b ON c [WHERE w]  ->  UPDATE t a SET ... FROM t2 b WHERE (c) AND (w)
    Private Function UpdateFrom(st As List(Of Tok)) As List(Of Tok)
        Dim parts = SplitTopWords(st, {"SET", "FROM", "WHERE"})
        If Not parts.ContainsKey("FROM") OrElse Not parts.ContainsKey("SET") Then Return st
        Dim target = parts("UPDATE")
        If target.Count <> 1 Then Return st
        Dim tgt = target(0).Text
        Dim fromToks = parts("FROM")
        Dim segs = SplitTop(fromToks, Function(t) t.IsWord("INNER") OrElse t.IsWord("JOIN"))
        segs = segs.Where(Function(s) s.Count > 0).ToList()
        If fromToks.Any(Function(t) t.IsWord("LEFT") OrElse t.IsWord("RIGHT") OrElse t.IsWord("OUTER")) Then Return st
        Dim baseRef = segs(0).Where(Function(t) Not t.IsWord("AS")).ToList()
        If baseRef.Count < 1 OrElse baseRef.Count > 2 Then Return st
        If Not (baseRef(baseRef.Count - 1).Text.Equals(tgt, StringComparison.OrdinalIgnoreCase) OrElse baseRef(0).Text.Equals(tgt, StringComparison.OrdinalIgnoreCase)) Then Return st
        Dim aliasName = baseRef(baseRef.Count - 1).Text
        Dim outT As New List(Of Tok) From {New Tok(TK.Word, "UPDATE")}
        outT.AddRange(baseRef)
        outT.Add(New Tok(TK.Word, "SET"))
        Dim sets = SplitTop(parts("SET"), Function(t) t.Kind = TK.Comma)
        For si = 0 To sets.Count - 1
            Dim s = sets(si)
            If s.Count > 2 AndAlso s(1).Kind = TK.Dot AndAlso s(0).Text.Equals(aliasName, StringComparison.OrdinalIgnoreCase) Then s = s.GetRange(2, s.Count - 2)
            If si > 0 Then outT.Add(New Tok(TK.Comma, ","))
            outT.AddRange(s)
        Next
        Dim conds As New List(Of List(Of Tok))
        Dim froms As New List(Of List(Of Tok))
        For Each seg In segs.Skip(1)
            Dim onAt = seg.FindIndex(Function(t) t.IsWord("ON"))
            If onAt < 0 Then Return st
            froms.Add(seg.GetRange(0, onAt))
            conds.Add(seg.GetRange(onAt + 1, seg.Count - onAt - 1))
        Next
        If parts.ContainsKey("WHERE") Then conds.Add(parts("WHERE"))
        If froms.Count > 0 Then
            outT.Add(New Tok(TK.Word, "FROM"))
            For fi = 0 To froms.Count - 1
                If fi > 0 Then outT.Add(New Tok(TK.Comma, ","))
                outT.AddRange(froms(fi))
            Next
        End If
        For ci = 0 To conds.Count - 1
            outT.Add(New Tok(TK.Word, If(ci = 0, "WHERE", "AND")))
            outT.Add(New Tok(TK.LPar, "("))
            outT.AddRange(conds(ci))
            outT.Add(New Tok(TK.RPar, ")"))
        Next
        Return outT
    End Function

    ' '' into a number column becomes 0, as SQL Server converts it (INSERT ... VALUES and UPDATE ... SET col = '')
    Private Function EmptyToZero(st As List(Of Tok), verb As String) As List(Of Tok)
        If ColumnTypes Is Nothing Then Return st
        ' '' becomes 0 for numeric columns as well, whereas SQL Server converts '' to 0 for
        ' integer and float types but raises an error for decimal and numeric.
        Dim isNum = Function(tbl As String, col As String) As Boolean
                        Dim types = ColumnTypes(tbl.ToLowerInvariant())
                        Dim ty As String = Nothing
                        Return types IsNot Nothing AndAlso types.TryGetValue(col.ToLowerInvariant(), ty) AndAlso
                            (ty.Contains("int") OrElse ty = "numeric" OrElse ty.StartsWith("double") OrElse ty = "real")
                    End Function
        Dim r As New List(Of Tok)(st)
        If verb = "INSERT" Then
            Dim k = 1
            If k < r.Count AndAlso r(k).IsWord("INTO") Then k += 1
            If k + 1 >= r.Count OrElse r(k).Kind <> TK.Word OrElse r(k + 1).Kind <> TK.LPar Then Return st
            Dim tbl = r(k).Text
            Dim c1 = MatchParen(r, k + 1)
            If c1 + 2 >= r.Count OrElse Not r(c1 + 1).IsWord("VALUES") OrElse r(c1 + 2).Kind <> TK.LPar Then Return st
            Dim cols = SplitTop(r.GetRange(k + 2, c1 - k - 2), Function(t) t.Kind = TK.Comma)
            Dim vStart = c1 + 3
            ' Only the first parenthesised VALUES row is scanned, so '' in later rows of a
            ' multi-row INSERT is left as a string.
            Dim vEnd = MatchParen(r, c1 + 2)
            Dim pos = vStart, ci = 0, depth = 0
            For j = vStart To vEnd - 1
                If r(j).Kind = TK.LPar Then depth += 1
                If r(j).Kind = TK.RPar Then depth -= 1
                If depth = 0 AndAlso r(j).Kind = TK.Comma Then ci += 1 : Continue For
                If depth = 0 AndAlso r(j).Kind = TK.Str AndAlso r(j).Text = "''" AndAlso ci < cols.Count AndAlso cols(ci).Count = 1 AndAlso
                   (j = vStart OrElse r(j - 1).Kind = TK.Comma) AndAlso (r(j + 1).Kind = TK.Comma OrElse j + 1 = vEnd) AndAlso
                   isNum(tbl, cols(ci)(0).Text) Then r(j) = New Tok(TK.Num, "0")
            Next
        Else
            If r.Count < 3 OrElse r(1).Kind <> TK.Word OrElse Not r(2).IsWord("SET") Then Return st
            Dim tbl = r(1).Text
            For j = 3 To r.Count - 2
                If r(j).Text = "=" AndAlso r(j + 1).Kind = TK.Str AndAlso r(j + 1).Text = "''" AndAlso r(j - 1).Kind = TK.Word AndAlso
                   (j + 2 = r.Count OrElse r(j + 2).Kind = TK.Comma OrElse r(j + 2).IsWord("WHERE")) AndAlso isNum(tbl, r(j - 1).Text) Then
                    r(j + 1) = New Tok(TK.Num, "0")
                End If
            Next
        End If
        Return r
    End Function

    ' ---------------------------------------------------------------- expression / scope level
    Public Function RewriteExpr(toks As List(Of Tok)) As List(Of Tok)
        Dim i = 0
        Return Scope(toks, i, False)
    End Function

    ''' <summary>Rewrites tokens up to the end (or the closing paren of this scope, not consumed).</summary>
    Private Function Scope(toks As List(Of Tok), ByRef i As Integer, inParen As Boolean) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim limit As List(Of Tok) = Nothing
        Dim inOrder = False, itemStart = -1
        Dim likeOpen = False
        While i < toks.Count
            Dim t = toks(i)
            If t.Kind = TK.RPar AndAlso inParen Then Exit While
            Dim isStop = t.Kind = TK.Comma OrElse t.Kind = TK.Semi OrElse t.Kind = TK.RPar OrElse (t.Kind = TK.Word AndAlso Stoppers.Contains(t.Text))
            If likeOpen AndAlso isStop Then
                likeOpen = False
                If Not t.IsWord("ESCAPE") Then o.Add(New Tok(TK.Word, "ESCAPE")) : o.Add(New Tok(TK.Str, "''"))
            End If
            If inOrder AndAlso t.Kind = TK.Comma Then
                EndOrderItem(o, itemStart) : itemStart = o.Count + 1
            End If
            If t.Kind = TK.LPar Then
                o.Add(t) : i += 1
                o.AddRange(Scope(toks, i, True))
                If i < toks.Count Then o.Add(toks(i))
                i += 1
                Continue While
            End If
            If t.Kind = TK.Word Then
                Dim u = t.Text.ToUpperInvariant()
                Dim nxtPar = i + 1 < toks.Count AndAlso toks(i + 1).Kind = TK.LPar
                If u = "SELECT" Then
                    o.Add(t) : i += 1
                    If i < toks.Count AndAlso (toks(i).IsWord("DISTINCT") OrElse toks(i).IsWord("ALL")) Then o.Add(toks(i)) : i += 1
                    If i < toks.Count AndAlso toks(i).IsWord("TOP") Then
                        i += 1
                        If toks(i).Kind = TK.LPar Then
                            Dim c = MatchParen(toks, i)
                            Dim j = i + 1
                            limit = Scope(toks.GetRange(0, c), j, False)
                            i = c + 1
                        Else
                            limit = New List(Of Tok) From {toks(i)} : i += 1
                        End If
                        ' PERCENT is skipped, so TOP (10) PERCENT becomes LIMIT 10 rows, whereas
                        ' SQL Server returns ten percent of the rows.
                        If i < toks.Count AndAlso toks(i).IsWord("PERCENT") Then i += 1
                    End If
                    Continue While
                ElseIf u = "ORDER" AndAlso i + 1 < toks.Count AndAlso toks(i + 1).IsWord("BY") Then
                    o.Add(t) : o.Add(toks(i + 1)) : i += 2
                    inOrder = True : itemStart = o.Count
                    Continue While
                ElseIf u = "LIKE" Then
                    ' SQL Server's default collation compares without regard to case
                    o.Add(New Tok(TK.Word, "ILIKE")) : i += 1 : likeOpen = True
                    Continue While
                ElseIf (u = "DATEADD" OrElse u = "DATEDIFF" OrElse u = "DATENAME" OrElse u = "DATEPART") AndAlso nxtPar AndAlso
                        i + 3 < toks.Count AndAlso toks(i + 2).Kind = TK.Word AndAlso toks(i + 3).Kind = TK.Comma Then
                    o.Add(New Tok(TK.Word, t.Text.ToLowerInvariant())) : o.Add(toks(i + 1))
                    o.Add(New Tok(TK.Str, "'" & toks(i + 2).Text.ToLowerInvariant() & "'"))
                    i += 3
                    Continue While
                ElseIf (u = "CONVERT" OrElse u = "CAST" OrElse u = "TRY_CONVERT" OrElse u = "TRY_CAST") AndAlso nxtPar Then
                    Dim c = MatchParen(toks, i + 1)
                    Dim inner = toks.GetRange(i + 2, c - i - 2)
                    ' TRY_CONVERT and TRY_CAST become plain CAST, so a value that cannot convert
                    ' raises an error instead of giving NULL as in SQL Server.
                    o.AddRange(ConvertCall(u.Replace("TRY_", ""), inner))
                    i = c + 1
                    Continue While
                ElseIf (u = "NVARCHAR" OrElse u = "NCHAR" OrElse u = "VARCHAR" OrElse u = "CHAR") AndAlso nxtPar Then
                    Dim c = MatchParen(toks, i + 1)
                    o.AddRange(Tokenize(MapType(toks.GetRange(i, c - i + 1))))
                    i = c + 1
                    Continue While
                ElseIf u = "LIMIT" OrElse (inOrder AndAlso (u = "UNION" OrElse u = "FOR" OrElse u = "OFFSET")) Then
                    If inOrder Then EndOrderItem(o, itemStart) : inOrder = False
                End If
            End If
            o.Add(t) : i += 1
        End While
        If likeOpen Then o.Add(New Tok(TK.Word, "ESCAPE")) : o.Add(New Tok(TK.Str, "''"))
        If inOrder Then
            If o.Count > 0 AndAlso o(o.Count - 1).Kind = TK.Semi Then
                o.RemoveAt(o.Count - 1) : EndOrderItem(o, itemStart) : o.Add(New Tok(TK.Semi, ";"))
            Else
                EndOrderItem(o, itemStart)
            End If
        End If
        If limit IsNot Nothing Then
            o.Add(New Tok(TK.Word, "LIMIT"))
            o.AddRange(limit)
        End If
        Return o
    End Function

    ' SQL Server sorts NULL lowest: ASC NULLS FIRST, DESC NULLS LAST
    Private Shared Sub EndOrderItem(o As List(Of Tok), itemStart As Integer)
        If itemStart < 0 OrElse itemStart >= o.Count Then Return
        For j = itemStart To o.Count - 1
            If o(j).IsWord("NULLS") Then Return
        Next
        Dim last = o(o.Count - 1)
        o.Add(New Tok(TK.Word, "NULLS"))
        o.Add(New Tok(TK.Word, If(last.IsWord("DESC"), "LAST", "FIRST")))
    End Sub

    Private Function ConvertCall(fn As String, inner As List(Of Tok)) As List(Of Tok)
        Dim typ As List(Of Tok), expr As List(Of Tok), style As String = Nothing
        If fn = "CAST" Then
            Dim asAt = -1, depth = 0
            For j = 0 To inner.Count - 1
                If inner(j).Kind = TK.LPar Then depth += 1
                If inner(j).Kind = TK.RPar Then depth -= 1
                If depth = 0 AndAlso inner(j).IsWord("AS") Then asAt = j
            Next
            If asAt < 0 Then Return Tokenize("CAST(" & Emit(RewriteExpr(inner)) & ")")
            expr = inner.GetRange(0, asAt) : typ = inner.GetRange(asAt + 1, inner.Count - asAt - 1)
        Else
            Dim args = SplitTop(inner, Function(t) t.Kind = TK.Comma)
            typ = args(0) : expr = args(1)
            If args.Count > 2 Then style = Emit(args(2))
        End If
        Dim e = Emit(RewriteExpr(expr))
        Dim pgType = MapType(typ)
        Dim fmt As String = Nothing
        ' Only these styles are mapped, and only when the target is not a date or timestamp type.
        ' Any other style, or a style used to parse a string into datetime or date, is dropped and
        ' a plain CAST is used, whereas SQL Server applies the style in both directions.
        Select Case style
            Case "108", "8" : fmt = "HH24:MI:SS"
            Case "101" : fmt = "MM/DD/YYYY"
            Case "103" : fmt = "DD/MM/YYYY"
            Case "106" : fmt = "DD Mon YYYY"
            Case "112" : fmt = "YYYYMMDD"
            Case "120", "20" : fmt = "YYYY-MM-DD HH24:MI:SS"
            Case "121", "21" : fmt = "YYYY-MM-DD HH24:MI:SS.MS"
            Case "100", "0" : fmt = "Mon DD YYYY FMHH12:MIAM"
        End Select
        If fmt IsNot Nothing AndAlso Not pgType.StartsWith("timestamp") AndAlso pgType <> "date" Then
            Return Tokenize("CAST(to_char(CAST(" & e & " AS timestamp), '" & fmt & "') AS " & pgType & ")")
        End If
        Return Tokenize("CAST(" & e & " AS " & pgType & ")")
    End Function

    Private Shared Function MapType(typ As List(Of Tok)) As String
        If typ.Count = 0 Then Return "text"
        Dim w = typ(0).Text.ToLowerInvariant()
        Dim args = If(typ.Count > 2 AndAlso typ(1).Kind = TK.LPar, Emit(typ.GetRange(2, typ.Count - 3)), Nothing)
        Select Case w
            Case "nvarchar", "varchar", "nchar", "char", "sysname", "nvarchar2"
                ' Without a length, or with max, the result is unbounded varchar, whereas SQL
                ' Server's CAST and CONVERT to these types without a length give 30 characters.
                If args Is Nothing OrElse args.Equals("max", StringComparison.OrdinalIgnoreCase) Then Return "varchar"
                Return "varchar(" & args & ")"
            Case "ntext", "text" : Return "text"
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp"
            Case "date" : Return "date"
            Case "time" : Return "time"
            Case "int", "integer" : Return "int"
            Case "bigint" : Return "bigint"
            ' tinyint becomes smallint, so negative values and values above 255 are accepted,
            ' whereas SQL Server's tinyint rejects them.
            Case "smallint", "tinyint" : Return "smallint"
            ' bit becomes int, so values other than 0 and 1 survive, whereas SQL Server turns any
            ' nonzero value into 1.
            Case "bit" : Return "int"
            Case "float" : Return "float8"
            Case "real" : Return "float4"
            Case "money", "smallmoney" : Return "numeric(19,4)"
            Case "decimal", "numeric" : Return If(args Is Nothing, "numeric", "numeric(" & args & ")")
            Case "uniqueidentifier" : Return "uuid"
        End Select
        Return Emit(typ)
    End Function

    ' ---------------------------------------------------------------- helpers
    Public Shared Function MatchParen(toks As List(Of Tok), openAt As Integer) As Integer
        Dim depth = 0
        For j = openAt To toks.Count - 1
            If toks(j).Kind = TK.LPar Then depth += 1
            If toks(j).Kind = TK.RPar Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return toks.Count - 1
    End Function

    ''' <summary>Splits at depth-0 tokens matching sep (the separators are dropped).</summary>
    Public Shared Function SplitTop(toks As List(Of Tok), sep As Func(Of Tok, Boolean)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For Each t In toks
            If t.Kind = TK.LPar Then depth += 1
            If t.Kind = TK.RPar Then depth -= 1
            If depth = 0 AndAlso sep(t) Then
                r.Add(New List(Of Tok))
            Else
                r(r.Count - 1).Add(t)
            End If
        Next
        Return r
    End Function

    ''' <summary>Splits a statement at the first depth-0 occurrence of each clause word; key = the word (first part = first word).</summary>
    Private Shared Function SplitTopWords(toks As List(Of Tok), words As String()) As Dictionary(Of String, List(Of Tok))
        Dim r As New Dictionary(Of String, List(Of Tok))(StringComparer.OrdinalIgnoreCase)
        Dim key = toks(0).Text.ToUpperInvariant()
        r(key) = New List(Of Tok)
        Dim depth = 0
        For j = 1 To toks.Count - 1
            Dim t = toks(j)
            If t.Kind = TK.LPar Then depth += 1
            If t.Kind = TK.RPar Then depth -= 1
            If depth = 0 AndAlso t.Kind = TK.Word AndAlso words.Contains(t.Text.ToUpperInvariant()) AndAlso Not r.ContainsKey(t.Text) Then
                key = t.Text.ToUpperInvariant() : r(key) = New List(Of Tok)
            Else
                r(key).Add(t)
            End If
        Next
        Return r
    End Function

    ''' <summary>Spellings of names in T-SQL text: lower-case -> spelling. Aliases (after AS) win over other uses.</summary>
    Public Shared Sub HarvestNames(sql As String, into As IDictionary(Of String, String), aliasesWin As Boolean)
        Dim toks = Tokenize(sql)
        For j = 0 To toks.Count - 1
            Dim t = toks(j)
            ' names inside the schema's dynamic SQL (function bodies' strings) count too
            If t.Kind = TK.Str AndAlso Not aliasesWin AndAlso t.Text.Length > 2 Then HarvestNames(t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'"), into, False)
            If t.Kind <> TK.Word AndAlso t.Kind <> TK.Quoted Then Continue For
            Dim key = t.Text.ToLowerInvariant()
            Dim isAlias = j > 0 AndAlso toks(j - 1).IsWord("AS")
            Dim cur As String = Nothing
            If Not into.TryGetValue(key, cur) Then
                into(key) = t.Text
            ElseIf aliasesWin AndAlso isAlias AndAlso Not cur.Equals(t.Text, StringComparison.Ordinal) Then
                into(key) = t.Text
            ElseIf Not aliasesWin AndAlso (cur = cur.ToUpperInvariant() OrElse cur = cur.ToLowerInvariant()) AndAlso
                    t.Text <> t.Text.ToUpperInvariant() AndAlso t.Text <> t.Text.ToLowerInvariant() Then
                into(key) = t.Text   ' prefer a CamelCase spelling over CREATE-style capitals
            End If
        Next
    End Sub
End Class
