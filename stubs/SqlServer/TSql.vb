Imports System.Text

''' <summary>One token of T-SQL text (K: w word, v @variable, s string, q quoted name, n number, p punctuation).</summary>
Public Class Tok
    Public K As Char, T As String, U As String
    Public Sub New(k As Char, t As String)
        Me.K = k : Me.T = t : U = If(k = "w"c, t.ToUpperInvariant(), t)
    End Sub
End Class

''' <summary>A statement: plain tokens, an IF (Cond, Body, Els) or a BEGIN..END block (Body only).</summary>
Public Class Stmt
    Public Toks As List(Of Tok), Cond As List(Of Tok), Body As List(Of Stmt), Els As List(Of Stmt)
End Class

''' <summary>Splits T-SQL into statements and rewrites them into SQLite's dialect.</summary>
Public Module TSql
    ReadOnly Hints As String() = {"NOLOCK", "READPAST", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "XLOCK", "READUNCOMMITTED", "READCOMMITTED", "SERIALIZABLE", "NOWAIT", "INDEX"}
    ReadOnly CondEnd As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "BEGIN", "EXEC", "EXECUTE", "PRINT", "SET", "DECLARE", "RETURN", "TRUNCATE", "COMMIT", "ROLLBACK", "RAISERROR", "IF"}
    ReadOnly JoinWords As String() = {"JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", ",", "ON", "WHERE", "AS"}

    Function W(s As String) As Tok
        Return New Tok("w"c, s)
    End Function
    Function P(s As String) As Tok
        Return New Tok("p"c, s)
    End Function
    Function S(text As String) As Tok
        Return New Tok("s"c, "'" & text.Replace("'", "''") & "'")
    End Function

    ''' <summary>Cuts text into tokens; comments go, N'..' becomes '..', [x] becomes "x".</summary>
    Function Lex(src As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = src.Length
        While i < n
            Dim c = src(i), nc = If(i + 1 < n, src(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nc = "-"c Then
                While i < n AndAlso src(i) <> ChrW(10) : i += 1 : End While
            ElseIf c = "/"c AndAlso nc = "*"c Then
                Dim e = src.IndexOf("*/", i + 2) : i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nc = "'"c) Then
                If c <> "'"c Then i += 1
                Dim j = i + 1
                Do
                    Dim e = src.IndexOf("'"c, j)
                    If e < 0 Then j = n : Exit Do
                    j = e + 1
                    If j < n AndAlso src(j) = "'"c Then j += 1 Else Exit Do
                Loop
                r.Add(New Tok("s"c, src.Substring(i, j - i))) : i = j
            ElseIf c = "["c OrElse c = """"c Then
                Dim cl = If(c = "["c, "]"c, """"c), j = i + 1, sb As New StringBuilder
                While j < n
                    If src(j) = cl Then
                        If j + 1 < n AndAlso src(j + 1) = cl Then sb.Append(cl) : j += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(src(j)) : j += 1
                End While
                r.Add(New Tok("q"c, """" & sb.ToString().Replace("""", """""") & """")) : i = j + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nc)) Then
                Dim j = i + 1
                If c = "0"c AndAlso (nc = "x"c OrElse nc = "X"c) Then
                    j = i + 2
                    While j < n AndAlso Uri.IsHexDigit(src(j)) : j += 1 : End While
                    r.Add(New Tok("n"c, "x'" & src.Substring(i + 2, j - i - 2) & "'")) : i = j : Continue While
                End If
                While j < n AndAlso (Char.IsDigit(src(j)) OrElse src(j) = "."c) : j += 1 : End While
                If j + 1 < n AndAlso (src(j) = "e"c OrElse src(j) = "E"c) AndAlso (Char.IsDigit(src(j + 1)) OrElse src(j + 1) = "-"c OrElse src(j + 1) = "+"c) Then
                    j += 2
                    While j < n AndAlso Char.IsDigit(src(j)) : j += 1 : End While
                End If
                r.Add(New Tok("n"c, src.Substring(i, j - i))) : i = j
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(src(j)) OrElse "_@#$".IndexOf(src(j)) >= 0) : j += 1 : End While
                r.Add(New Tok(If(c = "@"c, "v"c, "w"c), src.Substring(i, j - i))) : i = j
            Else
                Dim two = c & nc
                If two = "!<" Then two = ">="
                If two = "!>" Then two = "<="
                If {"<=", ">=", "<>", "!=", "||", "=="}.Contains(two) Then
                    r.Add(P(two)) : i += 2
                Else
                    r.Add(P(c)) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ''' <summary>Joins tokens into SQL text.</summary>
    Function Emit(ts As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder, prev As Tok = Nothing
        For Each t In ts
            If prev IsNot Nothing AndAlso Not ({".", ")", ","}.Contains(t.T) OrElse prev.T = "." OrElse prev.T = "(" OrElse (t.T = "(" AndAlso prev.K = "w"c)) Then sb.Append(" "c)
            sb.Append(t.T) : prev = t
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Index of the parenthesis closing the one at i.</summary>
    Function Match(ts As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To ts.Count - 1
            If ts(j).T = "(" Then d += 1
            If ts(j).T = ")" Then d -= 1 : If d = 0 Then Return j
        Next
        Return ts.Count - 1
    End Function

    ''' <summary>Index of the first word w at depth 0 in ts(from..upto-1), else -1.</summary>
    Function Find(ts As List(Of Tok), w As String, from As Integer, Optional upto As Integer = -1) As Integer
        Dim d = 0
        If upto < 0 Then upto = ts.Count
        For j = from To upto - 1
            If d = 0 AndAlso ts(j).U = w AndAlso ts(j).K <> "s"c AndAlso ts(j).K <> "q"c Then Return j
            If ts(j).T = "(" Then d += 1
            If ts(j).T = ")" Then d -= 1 : If d < 0 Then Return -1
        Next
        Return -1
    End Function

    Function Name(t As Tok) As String
        Return t.T.Trim(""""c).ToLowerInvariant()
    End Function

    ''' <summary>Splits a batch into statements (by ';', by statement keywords, IF/ELSE, BEGIN..END).</summary>
    Function Split(ts As List(Of Tok)) As List(Of Stmt)
        Dim i = 0
        Return ParseList(ts, i, False)
    End Function

    Private Function ParseList(ts As List(Of Tok), ByRef i As Integer, inBlock As Boolean) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While i < ts.Count
            If ts(i).T = ";" Then i += 1 : Continue While
            If inBlock AndAlso ts(i).U = "END" Then i += 1 : Exit While
            r.Add(ParseOne(ts, i))
        End While
        Return r
    End Function

    Private Function ParseOne(ts As List(Of Tok), ByRef i As Integer) As Stmt
        Dim st As New Stmt, u = ts(i).U
        If u = "IF" Then
            i += 1 : st.Cond = New List(Of Tok)
            Dim d = 0
            While i < ts.Count
                If d = 0 AndAlso st.Cond.Count > 0 AndAlso ts(i).K = "w"c AndAlso CondEnd.Contains(ts(i).U) Then Exit While
                If ts(i).T = "(" Then d += 1
                If ts(i).T = ")" Then d -= 1
                st.Cond.Add(ts(i)) : i += 1
            End While
            st.Body = New List(Of Stmt)
            If i < ts.Count Then st.Body.Add(ParseOne(ts, i))
            Dim j = i
            While j < ts.Count AndAlso ts(j).T = ";" : j += 1 : End While
            If j < ts.Count AndAlso ts(j).U = "ELSE" Then i = j + 1 : st.Els = New List(Of Stmt) From {ParseOne(ts, i)}
            Return st
        End If
        If u = "BEGIN" AndAlso Not (i + 1 < ts.Count AndAlso {"TRAN", "TRANSACTION", "DISTRIBUTED"}.Contains(ts(i + 1).U)) Then
            i += 1 : st.Body = ParseList(ts, i, True) : Return st
        End If
        st.Toks = New List(Of Tok)
        Dim dep = 0, cases = 0
        While i < ts.Count
            Dim t = ts(i)
            If dep = 0 AndAlso st.Toks.Count > 0 AndAlso (t.T = ";" OrElse (cases = 0 AndAlso (t.U = "ELSE" OrElse t.U = "END")) OrElse IsStart(ts, i, st.Toks)) Then Exit While
            If t.T = "(" Then dep += 1
            If t.T = ")" Then dep -= 1
            If t.U = "CASE" Then cases += 1
            If t.U = "END" AndAlso cases > 0 Then cases -= 1
            st.Toks.Add(t) : i += 1
        End While
        Return st
    End Function

    Private Function IsStart(ts As List(Of Tok), i As Integer, cur As List(Of Tok)) As Boolean
        If ts(i).K <> "w"c Then Return False
        Dim u = ts(i).U, pv = ts(i - 1).U, f = cur(0).U
        Select Case u
            Case "SELECT"
                If {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(pv) Then Return False
                If {"INSERT", "WITH", "CREATE", "ALTER"}.Contains(f) Then Return Find(cur, "SELECT", 0) >= 0 OrElse Find(cur, "VALUES", 0) >= 0
                Return True
            Case "INSERT", "UPDATE", "DELETE" : Return pv <> "ON" AndAlso f <> "CREATE"
            Case "DROP" : Return f <> "ALTER"
            Case "SET" : Return f <> "UPDATE" AndAlso pv <> "DELETE" AndAlso pv <> "UPDATE"
            Case "CREATE", "ALTER", "TRUNCATE", "DECLARE", "EXEC", "EXECUTE", "PRINT", "USE", "BEGIN", "COMMIT", "ROLLBACK", "IF", "RETURN", "SAVE", "RAISERROR"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>Rewrites T-SQL forms that SQLite lacks, in any statement.</summary>
    Function Generic(src As List(Of Tok)) As List(Of Tok)
        Dim ts As New List(Of Tok), i = 0
        While i < src.Count
            Dim t = src(i), u = t.U, nx = If(i + 1 < src.Count, src(i + 1).U, "")
            If (u = "DBO" OrElse t.T = """dbo""") AndAlso nx = "." Then
                If ts.Count >= 2 AndAlso ts(ts.Count - 1).T = "." Then ts.RemoveRange(ts.Count - 2, 2)
                i += 2 : Continue While
            End If
            If (u = "WITH" AndAlso nx = "(" AndAlso i + 2 < src.Count AndAlso Hints.Contains(src(i + 2).U)) OrElse
               (u = "(" AndAlso nx <> "INDEX" AndAlso Hints.Contains(nx) AndAlso ts.Count > 0 AndAlso ts(ts.Count - 1).K <> "p"c AndAlso Not {"IN", "VALUES", "EXISTS"}.Contains(ts(ts.Count - 1).U)) Then
                i = Match(src, If(u = "WITH", i + 1, i)) + 1 : Continue While
            End If
            If (u = "SYS" AndAlso nx = "." AndAlso i + 2 < src.Count AndAlso {"TABLES", "OBJECTS"}.Contains(src(i + 2).U)) OrElse
               (u = "INFORMATION_SCHEMA" AndAlso nx = "." AndAlso i + 2 < src.Count AndAlso src(i + 2).U = "TABLES") Then
                i += 2 : u = "SYSOBJECTS"
            End If
            Select Case u
                Case "SYSOBJECTS"
                    t = W("(SELECT name COLLATE NOCASE AS name, name COLLATE NOCASE AS TABLE_NAME, 'U' AS type, 'U' AS xtype, 'BASE TABLE' AS TABLE_TYPE, rowid AS object_id, rowid AS id FROM sqlite_master WHERE type='table')")
                Case "ISNULL" : If nx = "(" Then t = W("coalesce")
                Case "LEFT", "RIGHT" : If nx = "(" Then t = W("tsql_" & u.ToLowerInvariant())
                Case "SCOPE_IDENTITY" : t = W("last_insert_rowid")
                Case "@@IDENTITY" : t = W("last_insert_rowid()")
                Case "@@ROWCOUNT" : t = W("changes()")
                Case "@@TRANCOUNT" : t = W("tsql_trancount()")
                Case "@@ERROR" : t = New Tok("n"c, "0")
                Case "@@SPID" : t = New Tok("n"c, "51")
                Case "@@VERSION" : t = S("Microsoft SQL Server (stand-in on SQLite)")
                Case "OBJECT_ID"
                    If nx = "(" AndAlso i + 2 < src.Count AndAlso src(i + 2).K = "s"c Then
                        Dim nm = src(i + 2).T.Trim("'"c).Replace("[", "").Replace("]", "")
                        nm = nm.Substring(nm.LastIndexOf("."c) + 1)
                        t = W("(SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND name=" & S(nm).T & " COLLATE NOCASE)")
                        i = Match(src, i + 1)
                    End If
            End Select
            ts.Add(t) : i += 1
        End While
        i = 0
        While i < ts.Count
            Dim u = ts(i).U, nx = If(i + 1 < ts.Count, ts(i + 1).T, "")
            If (u = "CONVERT" OrElse u = "TRY_CONVERT") AndAlso nx = "(" Then
                Dim c = Find(ts, ",", i + 2)
                If c > 0 Then
                    Dim typ = String.Concat(ts.GetRange(i + 2, c - i - 2).Select(Function(x) x.T))
                    ts.RemoveRange(i, c - i + 1)
                    ts.InsertRange(i, {W("convert_"), P("("), S(typ), P(",")})
                End If
            ElseIf (u = "CAST" OrElse u = "TRY_CAST") AndAlso nx = "(" Then
                Dim e = Match(ts, i + 1), a = -1, j = i + 2
                While j < e
                    Dim k = Find(ts, "AS", j, e)
                    If k < 0 Then Exit While
                    a = k : j = k + 1
                End While
                If a > 0 Then
                    Dim typ = String.Concat(ts.GetRange(a + 1, e - a - 1).Select(Function(x) x.T))
                    ts.RemoveRange(a, e - a)
                    ts(i) = W("convert_")
                    ts.InsertRange(i + 2, {S(typ), P(",")})
                End If
            ElseIf {"DATEPART", "DATEADD", "DATEDIFF", "DATENAME"}.Contains(u) AndAlso nx = "(" AndAlso i + 2 < ts.Count AndAlso ts(i + 2).K = "w"c Then
                ts(i + 2) = S(ts(i + 2).T)
            ElseIf u = "SELECT" Then
                Dim j = i + 1
                If j < ts.Count AndAlso (ts(j).U = "DISTINCT" OrElse ts(j).U = "ALL") Then j += 1
                If j < ts.Count AndAlso ts(j).U = "TOP" Then
                    Dim k = j + 1, lim As List(Of Tok)
                    If ts(k).T = "(" Then
                        Dim e = Match(ts, k) : lim = ts.GetRange(k, e - k + 1) : k = e + 1
                    Else
                        lim = New List(Of Tok) From {ts(k)} : k += 1
                    End If
                    If k < ts.Count AndAlso ts(k).U = "PERCENT" Then k += 1 : lim = New List(Of Tok) From {New Tok("n"c, "-1")}
                    If k + 1 < ts.Count AndAlso ts(k).U = "WITH" AndAlso ts(k + 1).U = "TIES" Then k += 2
                    ts.RemoveRange(j, k - j)
                    Dim d = 0, e2 = i + 1
                    While e2 < ts.Count
                        If ts(e2).T = "(" Then d += 1
                        If ts(e2).T = ")" Then d -= 1 : If d < 0 Then Exit While
                        e2 += 1
                    End While
                    lim.Insert(0, W("LIMIT"))
                    ts.InsertRange(e2, lim)
                End If
            End If
            i += 1
        End While
        Return ts
    End Function

    ''' <summary>Rewrites one plain statement into the SQLite statements that do its work (none for no-ops).</summary>
    Function Rewrite(src As List(Of Tok)) As List(Of String)
        Dim ts = Generic(src), r As New List(Of String)
        If ts.Count = 0 Then Return r
        Dim f = ts(0).U, f1 = If(ts.Count > 1, ts(1).U, "")
        Select Case f
            Case "INSERT"
                If f1 <> "INTO" Then ts.Insert(1, W("INTO"))
            Case "DELETE" : ts = DeleteRw(ts)
            Case "UPDATE" : ts = UpdateRw(ts)
            Case "TRUNCATE" : ts = New List(Of Tok) From {W("DELETE"), W("FROM"), ts(2)}
            Case "CREATE"
                ts.RemoveAll(Function(x) x.U = "CLUSTERED" OrElse x.U = "NONCLUSTERED")
                If ts(1).U = "TABLE" Then Return CreateTable(ts)
                If Find(ts, "INDEX", 0) > 0 Then
                    Dim o = Find(ts, "ON", 0), e = Match(ts, ts.FindIndex(o, Function(x) x.T = "("))
                    ts.RemoveRange(e + 1, ts.Count - e - 1)
                End If
                If {"PROCEDURE", "PROC", "FUNCTION", "TRIGGER"}.Contains(f1) Then Return r
            Case "ALTER"
                Dim a = Find(ts, "ADD", 0)
                If f1 <> "TABLE" OrElse Find(ts, "ALTER", 1) > 0 OrElse Find(ts, "CONSTRAINT", 0) > 0 OrElse Find(ts, "CHECK", 0) > 0 OrElse Find(ts, "NOCHECK", 0) > 0 Then Return r
                If a > 0 Then
                    If {"CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "DEFAULT"}.Contains(ts(a + 1).U) Then Return r
                    Dim col = ColumnDef(ts.GetRange(a + 1, ts.Count - a - 1), Nothing)
                    ts.RemoveRange(a + 1, ts.Count - a - 1) : ts.Add(W("COLUMN")) : ts.AddRange(col)
                End If
            Case "DROP"
                Dim o = Find(ts, "ON", 2)
                If f1 = "INDEX" AndAlso o > 0 Then ts.RemoveRange(o, ts.Count - o)
        End Select
        r.Add(Emit(ts))
        Return r
    End Function

    ''' <summary>Splits a FROM clause into items: join words, table tokens, alias, ON condition.</summary>
    Private Class FromItem
        Public Join As New List(Of Tok), Tbl As New List(Of Tok), Als As Tok, OnC As List(Of Tok)
        Function Toks(withOn As Boolean) As List(Of Tok)
            Dim r As New List(Of Tok)(Join)
            r.AddRange(Tbl)
            If Als IsNot Nothing Then r.Add(Als)
            If withOn AndAlso OnC IsNot Nothing Then r.Add(W("ON")) : r.AddRange(OnC)
            Return r
        End Function
    End Class

    Private Function ParseFrom(ts As List(Of Tok)) As List(Of FromItem)
        Dim r As New List(Of FromItem), i = 0
        While i < ts.Count
            Dim it As New FromItem
            While i < ts.Count AndAlso ({"JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER"}.Contains(ts(i).U) OrElse ts(i).T = ",")
                it.Join.Add(ts(i)) : i += 1
            End While
            If i >= ts.Count Then Exit While
            If ts(i).T = "(" Then
                Dim e = Match(ts, i) : it.Tbl.AddRange(ts.GetRange(i, e - i + 1)) : i = e + 1
            Else
                it.Tbl.Add(ts(i)) : i += 1
            End If
            If i < ts.Count AndAlso ts(i).U = "AS" Then i += 1
            If i < ts.Count AndAlso ts(i).K <> "p"c AndAlso Not JoinWords.Contains(ts(i).U) Then it.Als = ts(i) : i += 1
            If i < ts.Count AndAlso ts(i).U = "ON" Then
                it.OnC = New List(Of Tok) : i += 1
                Dim d = 0
                While i < ts.Count AndAlso Not (d = 0 AndAlso ({"JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS"}.Contains(ts(i).U) OrElse ts(i).T = ","))
                    If ts(i).T = "(" Then d += 1
                    If ts(i).T = ")" Then d -= 1
                    it.OnC.Add(ts(i)) : i += 1
                End While
            End If
            r.Add(it)
        End While
        Return r
    End Function

    Private Function FindTarget(items As List(Of FromItem), tgt As String) As Integer
        For k = 0 To items.Count - 1
            If items(k).Tbl.Count = 1 AndAlso (Name(items(k).Tbl(0)) = tgt OrElse (items(k).Als IsNot Nothing AndAlso Name(items(k).Als) = tgt)) Then Return k
        Next
        Return -1
    End Function

    ''' <summary>UPDATE t SET .. FROM .. t a ..: the aliased row becomes the target (UPDATE t AS a SET .. FROM others WHERE on-conditions AND where).</summary>
    Private Function UpdateRw(ts As List(Of Tok)) As List(Of Tok)
        Dim iSet = Find(ts, "SET", 1)
        If iSet < 0 Then Return ts
        Dim iFrom = Find(ts, "FROM", iSet), iWhere = Find(ts, "WHERE", If(iFrom > 0, iFrom, iSet))
        Dim setEnd = If(iFrom > 0, iFrom, If(iWhere > 0, iWhere, ts.Count))
        Dim sets = ts.GetRange(iSet + 1, setEnd - iSet - 1), d = 0, j = 0
        While j < sets.Count
            If sets(j).T = "(" Then d += 1
            If sets(j).T = ")" Then d -= 1
            If d = 0 AndAlso (j = 0 OrElse sets(j - 1).T = ",") AndAlso j + 3 < sets.Count AndAlso sets(j + 1).T = "." AndAlso sets(j + 3).T = "=" Then sets.RemoveRange(j, 2)
            j += 1
        End While
        Dim head = ts.GetRange(0, iSet), whr = If(iWhere > 0, ts.GetRange(iWhere + 1, ts.Count - iWhere - 1), New List(Of Tok))
        Dim fromToks = If(iFrom > 0, ts.GetRange(iFrom + 1, If(iWhere > 0, iWhere, ts.Count) - iFrom - 1), Nothing)
        If fromToks IsNot Nothing Then
            Dim items = ParseFrom(fromToks), k = FindTarget(items, Name(head(head.Count - 1)))
            If k >= 0 Then
                Dim tgt = items(k), moved As New List(Of List(Of Tok))
                items.RemoveAt(k)
                If tgt.OnC IsNot Nothing Then moved.Add(tgt.OnC)
                If k = 0 AndAlso items.Count > 0 Then
                    items(0).Join.Clear()
                    If items(0).OnC IsNot Nothing Then moved.Add(items(0).OnC) : items(0).OnC = Nothing
                End If
                head = New List(Of Tok) From {ts(0)}
                head.AddRange(tgt.Tbl)
                If tgt.Als IsNot Nothing Then head.Add(W("AS")) : head.Add(tgt.Als)
                fromToks = New List(Of Tok)
                For Each it In items : fromToks.AddRange(it.Toks(True)) : Next
                If whr.Count > 0 Then moved.Add(whr)
                whr = New List(Of Tok)
                For Each m In moved
                    If whr.Count > 0 Then whr.Add(W("AND"))
                    whr.Add(P("(")) : whr.AddRange(m) : whr.Add(P(")"))
                Next
            End If
        End If
        Dim r As New List(Of Tok)(head)
        r.Add(W("SET")) : r.AddRange(sets)
        If fromToks IsNot Nothing AndAlso fromToks.Count > 0 Then r.Add(W("FROM")) : r.AddRange(fromToks)
        If whr.Count > 0 Then r.Add(W("WHERE")) : r.AddRange(whr)
        Return r
    End Function

    ''' <summary>DELETE t WHERE ..: adds FROM; DELETE [FROM] t FROM .. joins: deletes by rowid of the matching rows.</summary>
    Private Function DeleteRw(ts As List(Of Tok)) As List(Of Tok)
        If ts.Count > 1 AndAlso ts(1).U <> "FROM" Then ts.Insert(1, W("FROM"))
        Dim f2 = Find(ts, "FROM", 3)
        If f2 < 0 Then Return ts
        Dim iWhere = Find(ts, "WHERE", f2), e = If(iWhere > 0, iWhere, ts.Count)
        Dim fromToks = ts.GetRange(f2 + 1, e - f2 - 1), items = ParseFrom(fromToks), tgt = Name(ts(2))
        Dim k = FindTarget(items, tgt), r As New List(Of Tok) From {W("DELETE"), W("FROM")}
        Dim key As Tok = ts(2)
        If k >= 0 Then
            r.AddRange(items(k).Tbl)
            key = If(items(k).Als, items(k).Tbl(0))
        Else
            r.Add(ts(2)) : fromToks.InsertRange(0, {ts(2), P(",")})
        End If
        r.AddRange({W("WHERE"), W("rowid"), W("IN"), P("("), W("SELECT"), key, P("."), W("rowid"), W("FROM")})
        r.AddRange(fromToks)
        If iWhere > 0 Then r.AddRange(ts.GetRange(iWhere, ts.Count - iWhere))
        r.Add(P(")"))
        Return r
    End Function

    ''' <summary>Rewrites one column definition's type and options; ident gets the column name when it is IDENTITY.</summary>
    Private Function ColumnDef(c As List(Of Tok), ByRef ident As String) As List(Of Tok)
        Dim r As New List(Of Tok) From {c(0)}, i = 1, typ = If(c.Count > 1, Name(c(1)).ToUpperInvariant(), "")
        Dim isChar = {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME"}.Contains(typ)
        If c.Count > 1 Then
            r.Add(W(c(1).T.Trim(""""c))) : i = 2
            If i < c.Count AndAlso c(i).T = "(" Then
                Dim e = Match(c, i)
                If c(i + 1).U <> "MAX" Then r.AddRange(c.GetRange(i, e - i + 1))
                i = e + 1
            End If
            If isChar Then r.Add(W("COLLATE")) : r.Add(W("NOCASE"))
        End If
        Dim isId = False
        While i < c.Count
            Dim u = c(i).U
            If u = "IDENTITY" Then
                isId = True : i += 1
                If i < c.Count AndAlso c(i).T = "(" Then i = Match(c, i) + 1
                Continue While
            End If
            If u = "COLLATE" Then i += 2 : Continue While
            If u = "ROWGUIDCOL" OrElse u = "SPARSE" Then i += 1 : Continue While
            If u = "DEFAULT" AndAlso i + 2 < c.Count AndAlso c(i + 1).K = "w"c AndAlso c(i + 2).T = "(" Then
                Dim e = Match(c, i + 2)
                r.Add(c(i)) : r.Add(P("(")) : r.AddRange(c.GetRange(i + 1, e - i)) : r.Add(P(")")) : i = e + 1 : Continue While
            End If
            r.Add(c(i)) : i += 1
        End While
        If isId Then
            r(1) = W("INTEGER")
            If r.Count > 2 AndAlso r(2).T = "(" Then r.RemoveRange(2, Match(r, 2) - 1)
            For j = r.Count - 2 To 2 Step -1
                If r(j).U = "NOT" AndAlso r(j + 1).U = "NULL" Then r.RemoveRange(j, 2)
            Next
            ident = Name(c(0))
        End If
        Return r
    End Function

    ''' <summary>CREATE TABLE in T-SQL to SQLite: types, COLLATE NOCASE on text, IDENTITY, no CLUSTERED/WITH/ON [PRIMARY].</summary>
    Private Function CreateTable(ts As List(Of Tok)) As List(Of String)
        Dim o = ts.FindIndex(Function(x) x.T = "("), e = Match(ts, o), tbl = ts(o - 1)
        Dim items As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For j = o + 1 To e - 1
            If ts(j).T = "(" Then d += 1
            If ts(j).T = ")" Then d -= 1
            If d = 0 AndAlso ts(j).T = "," Then items.Add(cur) : cur = New List(Of Tok) Else cur.Add(ts(j))
        Next
        If cur.Count > 0 Then items.Add(cur)
        Dim outp As New List(Of Tok)(ts.GetRange(0, o + 1)), idents As New List(Of String), pk As New List(Of String)
        For Each it In items
            Dim f = it(0).U
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(f) Then
                If f = "INDEX" Then Continue For
                Dim w = Find(it, "WITH", 0)
                If w > 0 AndAlso w + 1 < it.Count AndAlso it(w + 1).T = "(" Then it.RemoveRange(w, Match(it, w + 1) - w + 1)
                Dim onp = Find(it, "ON", 0)
                If onp > 0 AndAlso Find(it, "FOREIGN", 0) < 0 Then it.RemoveRange(onp, it.Count - onp)
                Dim pkAt = Find(it, "PRIMARY", 0)
                If pkAt >= 0 Then
                    Dim po = it.FindIndex(pkAt, Function(x) x.T = "(")
                    For j = po + 1 To Match(it, po) - 1
                        If it(j).K = "w"c OrElse it(j).K = "q"c Then If it(j).U <> "ASC" AndAlso it(j).U <> "DESC" Then pk.Add(Name(it(j)))
                    Next
                End If
            Else
                Dim idc As String = Nothing
                it = ColumnDef(it, idc)
                If idc IsNot Nothing Then idents.Add(idc)
                If Find(it, "PRIMARY", 0) > 0 Then pk.Add(Name(it(0)))
            End If
            If outp.Count > o + 1 Then outp.Add(P(","))
            outp.AddRange(it)
        Next
        outp.Add(P(")"))
        Dim r As New List(Of String) From {Emit(outp)}
        For Each c In idents
            If pk.Count = 1 AndAlso pk(0) = c Then Continue For
            Dim t = tbl.T
            r.Add($"CREATE TRIGGER ""tr_{Name(tbl)}_{c}"" AFTER INSERT ON {t} WHEN NEW.""{c}"" IS NULL BEGIN UPDATE {t} SET ""{c}""=(SELECT IFNULL(MAX(""{c}""),0)+1 FROM {t}) WHERE rowid=NEW.rowid; END")
        Next
        Return r
    End Function
End Module
