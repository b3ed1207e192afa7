' Just enough T-SQL to MariaDB rewriting for the SQL text the code sends.
Imports System.Text

Friend Class Tok
    Public K As Char      ' w word, v @variable, s string, i quoted identifier, n number, p punctuation
    Public T As String    ' string/identifier: unquoted value
    Public Sp As Boolean  ' whitespace before

    Public Function [Is](word As String) As Boolean
        Return K = "w"c AndAlso String.Equals(T, word, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function IsP(s As String) As Boolean
        Return K = "p"c AndAlso T = s
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return K = "w"c OrElse K = "i"c
        End Get
    End Property
    Public Shared Function W(text As String) As Tok
        Return New Tok With {.K = "w"c, .T = text, .Sp = True}
    End Function
    Public Shared Function P(text As String) As Tok
        Return New Tok With {.K = "p"c, .T = text, .Sp = True}
    End Function
End Class

''' <summary>A statement: plain tokens, or IF cond with branches.</summary>
Friend Class Stmt
    Public Toks As List(Of Tok)
    Public Cond As List(Of Tok)
    Public ThenS As New List(Of Stmt)
    Public ElseS As New List(Of Stmt)
End Class

''' <summary>What a plain statement becomes.</summary>
Friend Class Act
    Public Kind As String = "sql"   ' sql, exec, use, skip
    Public Sql As String
    Public Counted As Boolean
    Public CurCmd As Integer
    Public Name As String
    Public Args As New List(Of KeyValuePair(Of String, List(Of Tok)))  ' name (Nothing = positional), value tokens
End Class

Friend Module TSql
    Private ReadOnly StartWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "USE", "EXEC", "EXECUTE", "DROP",
        "CREATE", "ALTER", "TRUNCATE", "WITH", "BEGIN", "PRINT", "RETURN", "GRANT"}

    Private ReadOnly PassWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CALL", "REPLACE", "SHOW", "DESCRIBE", "EXPLAIN", "COMMIT", "ROLLBACK", "START", "RENAME", "LOCK", "UNLOCK", "DO"}

    Private ReadOnly ListEnd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "LIMIT"}

#Region "Tokens"
    Public Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim sp = False
        While i < s.Length
            Dim c = s(i)
            Dim nx = If(i + 1 < s.Length, s(i + 1), ControlChars.NullChar)
            If Char.IsWhiteSpace(c) Then
                sp = True : i += 1 : Continue While
            End If
            If c = "-"c AndAlso nx = "-"c Then
                Dim e = s.IndexOf(ControlChars.Lf, i)
                i = If(e < 0, s.Length, e + 1) : sp = True : Continue While
            End If
            If c = "/"c AndAlso nx = "*"c Then
                Dim e = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, s.Length, e + 2) : sp = True : Continue While
            End If
            Dim t As New Tok With {.Sp = sp}
            sp = False
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                ' The N prefix is dropped, so N'abc' and 'abc' become the same string token.
                If c <> "'"c Then i += 1
                t.K = "s"c : t.T = ReadQuoted(s, i, "'"c)
            ElseIf c = "["c Then
                t.K = "i"c : t.T = ReadQuoted(s, i, "]"c)
            ElseIf c = """"c OrElse c = "`"c Then
                t.K = "i"c : t.T = ReadQuoted(s, i, c)
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "$"c OrElse s(j) = "#"c OrElse s(j) = "@"c)
                    j += 1
                End While
                t.K = If(c = "@"c, "v"c, "w"c) : t.T = s.Substring(i, j - i) : i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                Dim j = i + 1
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "."c)
                    j += 1
                End While
                t.K = "n"c : t.T = s.Substring(i, j - i) : i = j
            Else
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                t.K = "p"c
                If {"<>", "<=", ">=", "!=", "!<", "!>", "||", ":="}.Contains(two) Then
                    t.T = two : i += 2
                Else
                    t.T = c.ToString() : i += 1
                End If
            End If
            r.Add(t)
        End While
        Return r
    End Function

    Private Function ReadQuoted(s As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        Dim j = i + 1
        While j < s.Length
            If s(j) = close Then
                If j + 1 < s.Length AndAlso s(j + 1) = close Then
                    sb.Append(close) : j += 2 : Continue While
                End If
                j += 1 : Exit While
            End If
            sb.Append(s(j)) : j += 1
        End While
        i = j
        Return sb.ToString()
    End Function

    Public Function Emit(toks As IList(Of Tok)) As String
        Dim sb As New StringBuilder
        Dim prev As Tok = Nothing
        For Each t In toks
            If prev IsNot Nothing Then
                Dim wordish = Function(x As Tok) x.K <> "p"c
                If t.IsP("(") AndAlso prev.K = "w"c Then
                ElseIf t.IsP(".") OrElse prev.IsP(".") Then
                ElseIf t.Sp OrElse (wordish(t) AndAlso wordish(prev)) Then
                    sb.Append(" "c)
                End If
            End If
            Select Case t.K
                ' Backslashes are doubled because MariaDB by default reads a backslash in a string
                ' literal as an escape, which SQL Server does not.
                Case "s"c : sb.Append("'"c).Append(t.T.Replace("\", "\\").Replace("'", "''")).Append("'"c)
                Case "i"c : sb.Append("`"c).Append(t.T.Replace("`", "``")).Append("`"c)
                Case Else : sb.Append(t.T)
            End Select
            prev = t
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Token-level rewrites: dbo., COLLATE database_default, getdate(), isnull().</summary>
    Private Function Normalize(toks As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            Dim nx = If(i + 1 < toks.Count, toks(i + 1), Nothing)
            If t.IsName AndAlso t.T.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.IsP(".") AndAlso Not (r.Count > 0 AndAlso r(r.Count - 1).IsP(".")) Then
                If i + 2 < toks.Count Then toks(i + 2).Sp = t.Sp
                i += 2 : Continue While
            End If
            If t.Is("COLLATE") AndAlso nx IsNot Nothing AndAlso nx.IsName Then
                i += 2 : Continue While
            End If
            If nx IsNot Nothing AndAlso nx.IsP("(") Then
                ' MariaDB spells these now() and ifnull(); its own isnull() takes a single
                ' argument and only tests for NULL.
                If t.Is("getdate") Then t.T = "now"
                If t.Is("isnull") Then t.T = "ifnull"
            End If
            r.Add(t) : i += 1
        End While
        Return r
    End Function
#End Region

#Region "Statements"
    Public Function Parse(sql As String) As List(Of Stmt)
        Dim toks = Normalize(Tokenize(sql))
        Dim i = 0
        Return ParseList(toks, i, False)
    End Function

    Private Function ParseList(toks As List(Of Tok), ByRef i As Integer, inBlock As Boolean) As List(Of Stmt)
        Dim res As New List(Of Stmt)
        While i < toks.Count
            Dim t = toks(i)
            If t.IsP(";") OrElse t.Is("ELSE") Then
                i += 1 : Continue While
            End If
            If t.Is("END") Then
                i += 1
                If inBlock Then Exit While
                Continue While
            End If
            res.AddRange(ParseOne(toks, i))
        End While
        Return res
    End Function

    Private Function ParseOne(toks As List(Of Tok), ByRef i As Integer) As List(Of Stmt)
        While i < toks.Count AndAlso toks(i).IsP(";")
            i += 1
        End While
        If i >= toks.Count Then Return New List(Of Stmt)
        Dim t = toks(i)
        If t.Is("BEGIN") AndAlso Not (i + 1 < toks.Count AndAlso (toks(i + 1).Is("TRAN") OrElse toks(i + 1).Is("TRANSACTION"))) Then
            i += 1
            Return ParseList(toks, i, True)
        End If
        If t.Is("IF") Then
            i += 1
            Dim s As New Stmt With {.Cond = New List(Of Tok)}
            Dim depth = 0
            While i < toks.Count
                Dim c = toks(i)
                If c.IsP("(") Then depth += 1
                If c.IsP(")") Then depth -= 1
                If depth = 0 AndAlso s.Cond.Count > 0 AndAlso c.K = "w"c AndAlso StartWords.Contains(c.T) Then Exit While
                s.Cond.Add(c) : i += 1
            End While
            s.ThenS = ParseOne(toks, i)
            If i < toks.Count AndAlso toks(i).Is("ELSE") Then
                i += 1
                s.ElseS = ParseOne(toks, i)
            End If
            Return New List(Of Stmt) From {s}
        End If
        Return New List(Of Stmt) From {New Stmt With {.Toks = ReadSimple(toks, i)}}
    End Function

    ''' <summary>Reads one statement; T-SQL needs no ';', so a new statement starts at certain keywords.</summary>
    Private Function ReadSimple(toks As List(Of Tok), ByRef i As Integer) As List(Of Tok)
        Dim cur As New List(Of Tok)
        Dim depth = 0, caseD = 0
        Dim seenBody = False, seenSet = False
        Dim first = toks(i).T.ToUpperInvariant()
        While i < toks.Count
            Dim t = toks(i)
            If depth = 0 AndAlso cur.Count > 0 Then
                If t.IsP(";") Then
                    i += 1 : Exit While
                End If
                If t.K = "w"c Then
                    Dim u = t.T.ToUpperInvariant()
                    If caseD = 0 AndAlso (u = "END" OrElse u = "ELSE") Then Exit While
                    Dim nx = If(i + 1 < toks.Count, toks(i + 1), Nothing)
                    If StartWords.Contains(u) AndAlso SplitHere(first, u, cur(cur.Count - 1), nx, seenBody, seenSet) Then Exit While
                End If
            End If
            If t.IsP("(") Then depth += 1
            If t.IsP(")") Then depth -= 1
            If t.Is("CASE") Then caseD += 1
            If t.Is("END") AndAlso caseD > 0 Then caseD -= 1
            If depth = 0 AndAlso cur.Count > 0 Then
                If (t.Is("SELECT") OrElse t.Is("VALUES") OrElse t.Is("EXEC")) Then seenBody = True
                If t.Is("SET") Then seenSet = True
            End If
            cur.Add(t) : i += 1
        End While
        Return cur
    End Function

    Private Function SplitHere(first As String, u As String, prev As Tok, nx As Tok, seenBody As Boolean, seenSet As Boolean) As Boolean
        Select Case u
            Case "SELECT"
                If prev.Is("UNION") OrElse prev.Is("ALL") OrElse prev.Is("EXCEPT") OrElse prev.Is("INTERSECT") OrElse prev.Is("AS") Then Return False
                If (first = "INSERT" OrElse first = "WITH") AndAlso Not seenBody Then Return False
                Return True
            Case "SET"
                Return Not (first = "UPDATE" AndAlso Not seenSet)
            Case "EXEC", "EXECUTE"
                Return Not (first = "INSERT" AndAlso Not seenBody)
            Case "INSERT", "UPDATE", "DELETE"
                Return Not prev.Is("ON")
            Case "WITH"
                Return Not (nx IsNot Nothing AndAlso nx.IsP("("))
        End Select
        Return True
    End Function
#End Region

#Region "Statement rewrites"
    ''' <summary>Turns a plain statement into an action. openRowset(provider, connect, query) gives a table name.</summary>
    Public Function ToAction(src As List(Of Tok), openRowset As Func(Of String, String, String, String)) As Act
        Dim toks = ReplaceOpenRowset(New List(Of Tok)(src), openRowset)
        ' A statement that starts with a bare name is a procedure call, as in SQL Server.
        If toks(0).IsName AndAlso Not StartWords.Contains(toks(0).T) AndAlso Not PassWords.Contains(toks(0).T) Then toks.Insert(0, Tok.W("EXEC"))
        Dim a As New Act
        Dim first = toks(0).T.ToUpperInvariant()
        Select Case If(toks(0).K = "w"c, first, "")
            Case "DECLARE"
                ' The declared type is dropped, so the variable holds whatever the value gives it,
                ' unlike SQL Server, where DECLARE fixes the type and converts assigned values.
                ' Items without "=" are set to NULL, which is also where SQL Server starts a
                ' variable.
                Dim parts As New List(Of Tok) From {Tok.W("SET")}
                For Each item In SplitCommas(toks, 1, toks.Count)
                    If item.Count = 0 OrElse item(0).K <> "v"c Then Continue For
                    If parts.Count > 1 Then parts.Add(Tok.P(","))
                    parts.Add(item(0)) : parts.Add(Tok.P("="))
                    Dim eq = item.FindIndex(Function(x) x.IsP("="))
                    If eq > 0 Then parts.AddRange(item.Skip(eq + 1)) Else parts.Add(Tok.W("NULL"))
                Next
                If parts.Count = 1 Then a.Kind = "skip"
                a.Sql = Emit(parts)
            Case "SET"
                ' Session options such as SET NOCOUNT ON are skipped here, unlike SQL Server,
                ' where they change the session.
                If toks.Count > 1 AndAlso toks(1).K = "v"c Then a.Sql = Emit(toks) Else a.Kind = "skip"
            Case "PRINT", "GRANT"
                ' PRINT sends no message and GRANT changes no permissions here, unlike SQL Server.
                a.Kind = "skip"
            Case "USE"
                a.Kind = "use" : a.Name = If(toks.Count > 1, toks(1).T, "")
            Case "EXEC", "EXECUTE"
                a.Kind = "exec"
                Dim j = 1
                While j + 2 < toks.Count AndAlso toks(j + 1).IsP(".")
                    j += 2
                End While
                a.Name = If(j < toks.Count, toks(j).T, "")
                For Each item In SplitCommas(toks, j + 1, toks.Count)
                    If item.Count > 0 AndAlso (item.Last().Is("OUTPUT") OrElse item.Last().Is("OUT")) Then item.RemoveAt(item.Count - 1)
                    If item.Count = 0 Then Continue For
                    If item.Count >= 3 AndAlso item(0).K = "v"c AndAlso item(1).IsP("=") Then
                        a.Args.Add(New KeyValuePair(Of String, List(Of Tok))(item(0).T, item.Skip(2).ToList()))
                    Else
                        a.Args.Add(New KeyValuePair(Of String, List(Of Tok))(Nothing, item))
                    End If
                Next
            Case Else
                RewriteTop(toks)
                a.CurCmd = TdsWriter.CMD_SELECT
                Select Case first
                    Case "SELECT"
                        If Not SelectIntoVars(toks) AndAlso SelectIntoTable(toks) Then a.Counted = True : a.CurCmd = TdsWriter.CMD_INSERT
                    Case "UPDATE"
                        UpdateFrom(toks) : a.Counted = True : a.CurCmd = TdsWriter.CMD_UPDATE
                    Case "INSERT"
                        a.Counted = True : a.CurCmd = TdsWriter.CMD_INSERT
                    Case "DELETE"
                        a.Counted = True : a.CurCmd = TdsWriter.CMD_DELETE
                End Select
                SelectAliases(toks)
                a.Sql = Emit(toks)
        End Select
        Return a
    End Function

    ''' <summary>Splits toks[from, to) at depth-0 commas.</summary>
    Private Function SplitCommas(toks As List(Of Tok), from As Integer, [to] As Integer) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For k = from To [to] - 1
            Dim t = toks(k)
            If t.IsP("(") Then depth += 1
            If t.IsP(")") Then depth -= 1
            If depth = 0 AndAlso t.IsP(",") Then
                res.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 OrElse res.Count > 0 Then res.Add(cur)
        Return res
    End Function

    ''' <summary>Index of the first depth-0 word in [from, to) among words, or -1.</summary>
    Private Function FindTop(toks As List(Of Tok), from As Integer, words As String(), Optional [to] As Integer = -1) As Integer
        If [to] < 0 Then [to] = toks.Count
        Dim depth = 0
        For k = from To [to] - 1
            Dim t = toks(k)
            If t.IsP("(") Then depth += 1
            If t.IsP(")") Then depth -= 1
            If depth < 0 Then Return -1
            If depth = 0 AndAlso t.K = "w"c AndAlso words.Any(Function(x) t.Is(x)) Then Return k
        Next
        Return -1
    End Function

    ''' <summary>Index where the scope that contains position k ends (its closing paren or the end).</summary>
    Private Function ScopeEnd(toks As List(Of Tok), k As Integer) As Integer
        Dim depth = 0
        For j = k To toks.Count - 1
            If toks(j).IsP("(") Then depth += 1
            If toks(j).IsP(")") Then
                depth -= 1
                If depth < 0 Then Return j
            End If
        Next
        Return toks.Count
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n / TOP (n) → ... LIMIT n at the end of that SELECT.</summary>
    Private Sub RewriteTop(toks As List(Of Tok))
        For k = toks.Count - 1 To 0 Step -1
            If Not toks(k).Is("SELECT") Then Continue For
            Dim j = k + 1
            If j < toks.Count AndAlso (toks(j).Is("DISTINCT") OrElse toks(j).Is("ALL")) Then j += 1
            ' Only the count is moved to LIMIT, so for SELECT TOP 10 PERCENT a the PERCENT word
            ' stays in the select list, and WITH TIES is not handled, unlike SQL Server.
            If j + 1 >= toks.Count OrElse Not toks(j).Is("TOP") Then Continue For
            Dim n As List(Of Tok)
            Dim cnt As Integer
            If toks(j + 1).IsP("(") Then
                Dim e = ScopeEnd(toks, j + 2)
                n = toks.GetRange(j + 2, e - j - 2)
                cnt = e - j + 1
            Else
                n = New List(Of Tok) From {toks(j + 1)}
                cnt = 2
            End If
            toks.RemoveRange(j, cnt)
            Dim at = ScopeEnd(toks, j)
            Dim ins As New List(Of Tok) From {Tok.W("LIMIT")}
            For Each t In n
                ins.Add(New Tok With {.K = t.K, .T = t.T, .Sp = True})
            Next
            toks.InsertRange(at, ins)
        Next
    End Sub

    ''' <summary>SELECT @a = x, @b = y FROM ... → SELECT x, y INTO @a, @b FROM ...</summary>
    Private Function SelectIntoVars(toks As List(Of Tok)) As Boolean
        If toks.Count < 3 OrElse toks(1).K <> "v"c OrElse Not toks(2).IsP("=") Then Return False
        Dim e = FindTop(toks, 1, {"FROM", "WHERE", "GROUP", "ORDER", "HAVING", "LIMIT"})
        If e < 0 Then e = toks.Count
        Dim exprs As New List(Of Tok), vars As New List(Of Tok)
        For Each item In SplitCommas(toks, 1, e)
            If item.Count < 3 OrElse item(0).K <> "v"c OrElse Not item(1).IsP("=") Then Return False
            If exprs.Count > 0 Then exprs.Add(Tok.P(",")) : vars.Add(Tok.P(","))
            exprs.AddRange(item.Skip(2)) : vars.Add(item(0))
        Next
        Dim rest = toks.GetRange(e, toks.Count - e)
        toks.RemoveRange(1, toks.Count - 1)
        toks.AddRange(exprs) : toks.Add(Tok.W("INTO")) : toks.AddRange(vars) : toks.AddRange(rest)
        Return True
    End Function

    ''' <summary>SELECT ... INTO t FROM ... → CREATE TABLE t AS SELECT ... FROM ...</summary>
    Private Function SelectIntoTable(toks As List(Of Tok)) As Boolean
        Dim k = FindTop(toks, 1, {"INTO", "FROM"})
        If k < 0 OrElse Not toks(k).Is("INTO") OrElse k + 1 >= toks.Count OrElse Not toks(k + 1).IsName Then Return False
        Dim name = toks(k + 1)
        toks.RemoveRange(k, 2)
        ' MariaDB's SELECT ... INTO only fills variables or files, so the new table is made with
        ' CREATE TABLE ... AS SELECT.
        toks.InsertRange(0, {Tok.W("CREATE"), Tok.W("TABLE"), name, Tok.W("AS")})
        Return True
    End Function

    ''' <summary>UPDATE t SET ... FROM src ... WHERE ... → UPDATE t, src ... SET ... WHERE ... (MariaDB multi-table).</summary>
    Private Sub UpdateFrom(toks As List(Of Tok))
        Dim s = FindTop(toks, 1, {"SET"})
        If s < 0 Then Return
        Dim f = FindTop(toks, s + 1, {"FROM"})
        If f < 0 Then Return
        Dim wh = FindTop(toks, f + 1, {"WHERE"})
        If wh < 0 Then wh = toks.Count
        Dim target = toks.GetRange(1, s - 1)
        Dim setPart = toks.GetRange(s, f - s)
        Dim fromPart = toks.GetRange(f + 1, wh - f - 1)
        Dim wherePart = toks.GetRange(wh, toks.Count - wh)
        Dim tname = target.Last().T
        ' SET columns belong to the target in T-SQL; qualify them so MariaDB sees no ambiguity.
        Dim items = SplitCommas(setPart, 1, setPart.Count)
        setPart = New List(Of Tok) From {setPart(0)}
        For Each it In items
            If setPart.Count > 1 Then setPart.Add(Tok.P(","))
            If it.Count >= 2 AndAlso it(0).IsName AndAlso it(1).IsP("=") Then
                setPart.Add(New Tok With {.K = target.Last().K, .T = tname, .Sp = True})
                setPart.Add(New Tok With {.K = "p"c, .T = "."})
                it(0).Sp = False
            End If
            setPart.AddRange(it)
        Next
        Dim r As New List(Of Tok) From {toks(0)}
        If Not fromPart.Any(Function(x) x.IsName AndAlso x.T.Equals(tname, StringComparison.OrdinalIgnoreCase)) Then
            r.AddRange(target) : r.Add(Tok.P(","))
        End If
        r.AddRange(fromPart) : r.AddRange(setPart) : r.AddRange(wherePart)
        toks.Clear() : toks.AddRange(r)
    End Sub

    ''' <summary>Select-list items written "name = expr" → "expr AS name".</summary>
    Private Sub SelectAliases(toks As List(Of Tok))
        For k = toks.Count - 1 To 0 Step -1
            If Not toks(k).Is("SELECT") Then Continue For
            Dim st = k + 1
            If st < toks.Count AndAlso (toks(st).Is("DISTINCT") OrElse toks(st).Is("ALL")) Then st += 1
            Dim e = FindTop(toks, st, ListEnd.ToArray())
            If e < 0 Then e = ScopeEnd(toks, st)
            Dim items = SplitCommas(toks, st, e)
            If Not items.Any(Function(it) it.Count >= 3 AndAlso it(0).IsName AndAlso it(1).IsP("=")) Then Continue For
            Dim r As New List(Of Tok)
            For Each it In items
                If r.Count > 0 Then r.Add(Tok.P(","))
                If it.Count >= 3 AndAlso it(0).IsName AndAlso it(1).IsP("=") Then
                    r.AddRange(it.Skip(2)) : r.Add(Tok.W("AS"))
                    r.Add(New Tok With {.K = it(0).K, .T = it(0).T, .Sp = True})
                Else
                    r.AddRange(it)
                End If
            Next
            toks.RemoveRange(st, e - st)
            toks.InsertRange(st, r)
        Next
    End Sub

    ''' <summary>OPENROWSET('provider', 'connect', 'query') → a table the caller fills.</summary>
    Private Function ReplaceOpenRowset(toks As List(Of Tok), openRowset As Func(Of String, String, String, String)) As List(Of Tok)
        Dim k = -1
        While k + 8 < toks.Count
            k += 1
            If toks(k).Is("OPENROWSET") AndAlso toks(k + 1).IsP("(") AndAlso toks(k + 2).K = "s"c AndAlso toks(k + 3).IsP(",") AndAlso
               toks(k + 4).K = "s"c AndAlso toks(k + 5).IsP(",") AndAlso toks(k + 6).K = "s"c AndAlso toks(k + 7).IsP(")") Then
                Dim name = openRowset(toks(k + 2).T, toks(k + 4).T, toks(k + 6).T)
                Dim sp = toks(k).Sp
                toks.RemoveRange(k, 8)
                toks.Insert(k, New Tok With {.K = "w"c, .T = name, .Sp = sp})
            End If
        End While
        Return toks
    End Function
#End Region
End Module
