' Part of the SQL Server stand-in (see Tds.vb): splits T-SQL batches and rewrites the forms SQLite lacks.
Imports System.Text
Imports System.Text.RegularExpressions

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
  ReadOnly LexRx As New Regex("\s+|--[^\n]*|/\*[\s\S]*?(\*/|$)|[Nn]?(?<s>'(?:[^']|'')*'?)|\[(?<b>(?:[^\]]|\]\])*)\]?|(?<q>""(?:[^""]|"""")*""?)|0[xX](?<x>[0-9a-fA-F]*)|(?<n>(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?)|(?<v>@[\w@#$]*)|(?<w>[\w#][\w@#$]*)|(?<p><=|>=|<>|!=|\|\||.)")
  ReadOnly Hints As String() = {"NOLOCK", "READPAST", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "INDEX"}
  ReadOnly CondEnd As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "BEGIN", "EXEC", "EXECUTE", "PRINT", "SET", "DECLARE", "RETURN", "TRUNCATE", "COMMIT", "ROLLBACK", "IF"}
  ReadOnly JoinW As String() = {"JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", ","}

  Function W(s As String) As Tok
    Return New Tok("w"c, s)
  End Function
  Function P(s As String) As Tok
    Return New Tok("p"c, s)
  End Function
  Function S(text As String) As Tok
    Return New Tok("s"c, "'" & text.Replace("'", "''") & "'")
  End Function
  Function Name(t As Tok) As String
    Return t.T.Trim(""""c).ToLowerInvariant()
  End Function

  ''' <summary>Cuts text into tokens; comments go, N'..' becomes '..', [x] becomes "x", 0x.. becomes x'..'.</summary>
  Function Lex(src As String) As List(Of Tok)
    Dim r As New List(Of Tok)
    For Each m As Match In LexRx.Matches(src)
      For Each g In {"s", "b", "q", "x", "n", "v", "w", "p"}
        If Not m.Groups(g).Success Then Continue For
        Dim v = m.Groups(g).Value
        If g = "b" Then r.Add(New Tok("q"c, """" & v.Replace("]]", "]").Replace("""", """""") & """"))
        If g = "x" Then r.Add(New Tok("n"c, "x'" & v & "'"))
        If "sqnvwp".Contains(g) Then r.Add(New Tok(g, v))
        Exit For
      Next
    Next
    Return r
  End Function

  ''' <summary>Joins tokens into SQL text.</summary>
  Function Emit(ts As IEnumerable(Of Tok)) As String
    Dim sb As New StringBuilder, pv As Tok = Nothing
    For Each t In ts
      If pv IsNot Nothing AndAlso Not ({".", ")", ","}.Contains(t.T) OrElse pv.T = "." OrElse pv.T = "(" OrElse (t.T = "(" AndAlso pv.K = "w"c)) Then sb.Append(" "c)
      sb.Append(t.T) : pv = t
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

  ''' <summary>Index of the first token w at depth 0 in ts(from..upto-1), else -1.</summary>
  Function Find(ts As List(Of Tok), w As String, from As Integer, Optional upto As Integer = -1) As Integer
    Dim d = 0
    For j = from To If(upto < 0, ts.Count, upto) - 1
      If d = 0 AndAlso ts(j).U = w AndAlso ts(j).K <> "s"c Then Return j
      If ts(j).T = "(" Then d += 1
      If ts(j).T = ")" Then d -= 1 : If d < 0 Then Return -1
    Next
    Return -1
  End Function

  ''' <summary>Splits a batch into statements (at ';', at statement keywords, IF/ELSE, BEGIN..END).</summary>
  Function Split(ts As List(Of Tok), ByRef i As Integer, Optional inBlock As Boolean = False) As List(Of Stmt)
    Dim r As New List(Of Stmt)
    While i < ts.Count
      If ts(i).T = ";" Then i += 1 : Continue While
      If inBlock AndAlso ts(i).U = "END" Then i += 1 : Exit While
      r.Add(ParseOne(ts, i))
    End While
    Return r
  End Function

  Private Function ParseOne(ts As List(Of Tok), ByRef i As Integer) As Stmt
    Dim st As New Stmt, u = ts(i).U, d = 0
    If u = "IF" Then
      i += 1 : st.Cond = New List(Of Tok)
      While i < ts.Count AndAlso Not (d = 0 AndAlso st.Cond.Count > 0 AndAlso ts(i).K = "w"c AndAlso CondEnd.Contains(ts(i).U))
        d += If(ts(i).T = "(", 1, If(ts(i).T = ")", -1, 0))
        st.Cond.Add(ts(i)) : i += 1
      End While
      st.Body = New List(Of Stmt)
      If i < ts.Count Then st.Body.Add(ParseOne(ts, i))
      Dim j = i
      While j < ts.Count AndAlso ts(j).T = ";" : j += 1 : End While
      If j < ts.Count AndAlso ts(j).U = "ELSE" Then i = j + 1 : st.Els = New List(Of Stmt) From {ParseOne(ts, i)}
      Return st
    End If
    If u = "BEGIN" AndAlso Not (i + 1 < ts.Count AndAlso {"TRAN", "TRANSACTION"}.Contains(ts(i + 1).U)) Then
      i += 1 : st.Body = Split(ts, i, True) : Return st
    End If
    st.Toks = New List(Of Tok)
    Dim cases = 0
    While i < ts.Count
      Dim t = ts(i)
      If d = 0 AndAlso st.Toks.Count > 0 AndAlso (t.T = ";" OrElse (cases = 0 AndAlso (t.U = "ELSE" OrElse t.U = "END")) OrElse IsStart(ts, i, st.Toks)) Then Exit While
      d += If(t.T = "(", 1, If(t.T = ")", -1, 0))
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
        Return Not {"INSERT", "WITH", "CREATE"}.Contains(f) OrElse Find(cur, "SELECT", 0) >= 0 OrElse Find(cur, "VALUES", 0) >= 0
      Case "INSERT", "UPDATE", "DELETE" : Return pv <> "ON"
      Case "DROP" : Return f <> "ALTER"
      Case "SET" : Return f <> "UPDATE" AndAlso pv <> "DELETE" AndAlso pv <> "UPDATE"
    End Select
    Return CondEnd.Contains(u) OrElse u = "USE"
  End Function

  ''' <summary>Rewrites T-SQL forms that SQLite lacks, in any statement.</summary>
  Function Generic(src As List(Of Tok)) As List(Of Tok)
    Dim ts As New List(Of Tok), i = 0
    While i < src.Count
      Dim t = src(i), u = t.U, nx = If(i + 1 < src.Count, src(i + 1).U, ""), n2 = If(i + 2 < src.Count, src(i + 2).U, "")
      If (u = "DBO" OrElse t.T = """dbo""") AndAlso nx = "." Then   ' [db.]dbo.x -> x
        If ts.Count >= 2 AndAlso ts(ts.Count - 1).T = "." Then ts.RemoveRange(ts.Count - 2, 2)
        i += 2 : Continue While
      End If
      If (u = "WITH" AndAlso nx = "(" AndAlso Hints.Contains(n2)) OrElse (u = "(" AndAlso nx <> "INDEX" AndAlso Hints.Contains(nx) AndAlso ts.Count > 0 AndAlso ts(ts.Count - 1).K <> "p"c) Then
        i = Match(src, If(u = "WITH", i + 1, i)) + 1 : Continue While   ' table hints
      End If
      If t.K = "s"c AndAlso t.T.Length < 30 Then t = New Tok("s"c, "'" & Fn.NormDate(t.T.Trim("'"c)) & "'")
      If t.T = "+" AndAlso i > 0 AndAlso (src(i - 1).K = "s"c OrElse (i + 1 < src.Count AndAlso src(i + 1).K = "s"c)) Then t = P("||")
      Select Case u
        Case "ISNULL" : If nx = "(" Then t = W("coalesce")
        Case "LEFT", "RIGHT" : If nx = "(" Then t = W("tsql_" & u)
        Case "SCOPE_IDENTITY" : t = W("last_insert_rowid")
        Case "@@IDENTITY" : t = W("last_insert_rowid()")
        Case "@@ROWCOUNT" : t = W("changes()")
        Case "@@TRANCOUNT" : t = W("tsql_trancount()")
        Case "OBJECT_ID"
          If nx = "(" AndAlso i + 2 < src.Count AndAlso src(i + 2).K = "s"c Then
            Dim nm = src(i + 2).T.Trim("'"c).Replace("[", "").Replace("]", "")
            t = W("(SELECT rowid FROM sqlite_master WHERE name=" & S(nm.Substring(nm.LastIndexOf("."c) + 1)).T & " COLLATE NOCASE)")
            i = Match(src, i + 1)
          End If
      End Select
      ts.Add(t) : i += 1
    End While
    i = -1
    While i < ts.Count - 3
      i += 1
      Dim u = ts(i).U
      If ts(i + 1).T <> "(" AndAlso u <> "SELECT" Then Continue While
      If u = "CONVERT" Then   ' CONVERT(type, x[, style]) -> convert_('type', x[, style])
        Dim c = Find(ts, ",", i + 2)
        If c < 0 Then Continue While
        Dim typ = String.Concat(ts.GetRange(i + 2, c - i - 2).Select(Function(x) x.T))
        ts.RemoveRange(i, c - i + 1)
        ts.InsertRange(i, {W("convert_"), P("("), S(typ), P(",")})
      ElseIf u = "CAST" Then   ' CAST(x AS type) -> convert_('type', x)
        Dim e = Match(ts, i + 1), a = -1, k = Find(ts, "AS", i + 2, e)
        While k > 0 : a = k : k = Find(ts, "AS", k + 1, e) : End While
        If a < 0 Then Continue While
        Dim typ = String.Concat(ts.GetRange(a + 1, e - a - 1).Select(Function(x) x.T))
        ts.RemoveRange(a, e - a)
        ts(i) = W("convert_")
        ts.InsertRange(i + 2, {S(typ), P(",")})
      ElseIf u = "DATEPART" AndAlso ts(i + 2).K = "w"c Then
        ts(i + 2) = S(ts(i + 2).T)
      ElseIf u = "SELECT" Then   ' SELECT [DISTINCT] TOP n|(n) ... -> SELECT ... LIMIT n
        Dim j = If(ts(i + 1).U = "DISTINCT", i + 2, i + 1)
        If ts(j).U <> "TOP" Then Continue While
        Dim k = If(ts(j + 1).T = "(", Match(ts, j + 1), j + 1), lim = ts.GetRange(j + 1, k - j)
        ts.RemoveRange(j, k - j + 1)
        Dim e = Find(ts, ")", i)
        lim.Insert(0, W("LIMIT"))
        ts.InsertRange(If(e < 0, ts.Count, e), lim)
      End If
    End While
    Return ts
  End Function

  ''' <summary>Rewrites one plain statement into the SQLite statements that do its work (none for no-ops).</summary>
  Function Rewrite(src As List(Of Tok)) As List(Of String)
    Dim ts = Generic(src), r As New List(Of String)
    Dim f = ts(0).U, f1 = If(ts.Count > 1, ts(1).U, "")
    Select Case f
      Case "INSERT" : If f1 <> "INTO" Then ts.Insert(1, W("INTO"))
      Case "DELETE" : If f1 <> "FROM" Then ts.Insert(1, W("FROM"))
      Case "UPDATE" : ts = UpdateRw(ts)
      Case "TRUNCATE" : ts = New List(Of Tok) From {W("DELETE"), W("FROM"), ts(2)}
      Case "CREATE"
        ts.RemoveAll(Function(x) x.U = "CLUSTERED" OrElse x.U = "NONCLUSTERED")
        If ts(1).U = "TABLE" Then Return CreateTable(ts)
        If {"PROCEDURE", "PROC", "FUNCTION", "TRIGGER"}.Contains(f1) Then Return r
        If Find(ts, "INDEX", 0) > 0 Then   ' drop INCLUDE (..), WITH (..), ON [PRIMARY]
          Dim e = Match(ts, ts.FindIndex(Find(ts, "ON", 0), Function(x) x.T = "("))
          ts.RemoveRange(e + 1, ts.Count - e - 1)
        End If
      Case "ALTER" : Return r   ' constraints added later are not needed here
    End Select
    r.Add(Emit(ts))
    Return r
  End Function

  ''' <summary>One item of a FROM clause: join words, table (or subquery), alias, ON condition.</summary>
  Private Class FromItem
    Public Join As New List(Of Tok), Tbl As New List(Of Tok), Als As Tok, OnC As List(Of Tok)
  End Class

  Private Function ParseFrom(ts As List(Of Tok)) As List(Of FromItem)
    Dim r As New List(Of FromItem), i = 0
    While i < ts.Count
      Dim it As New FromItem
      While i < ts.Count AndAlso JoinW.Contains(ts(i).U) : it.Join.Add(ts(i)) : i += 1 : End While
      If i >= ts.Count Then Exit While
      Dim e = If(ts(i).T = "(", Match(ts, i), i)
      it.Tbl.AddRange(ts.GetRange(i, e - i + 1)) : i = e + 1
      If i < ts.Count AndAlso ts(i).U = "AS" Then i += 1
      If i < ts.Count AndAlso ts(i).K <> "p"c AndAlso Not JoinW.Contains(ts(i).U) AndAlso ts(i).U <> "ON" Then it.Als = ts(i) : i += 1
      If i < ts.Count AndAlso ts(i).U = "ON" Then
        it.OnC = New List(Of Tok) : i += 1
        Dim d = 0
        While i < ts.Count AndAlso Not (d = 0 AndAlso JoinW.Contains(ts(i).U) AndAlso ts(i).U <> "OUTER")
          d += If(ts(i).T = "(", 1, If(ts(i).T = ")", -1, 0))
          it.OnC.Add(ts(i)) : i += 1
        End While
      End If
      r.Add(it)
    End While
    Return r
  End Function

  ''' <summary>UPDATE t SET .. FROM .. t a ..: the aliased row is the target: UPDATE t AS a SET .. FROM others WHERE (ON conditions) AND (where).
  ''' SET columns lose their qualifier.</summary>
  Private Function UpdateRw(ts As List(Of Tok)) As List(Of Tok)
    Dim iSet = Find(ts, "SET", 1)
    If iSet < 0 Then Return ts
    Dim iFrom = Find(ts, "FROM", iSet), iWhere = Find(ts, "WHERE", iSet), e = If(iWhere > 0, iWhere, ts.Count)
    Dim sets = ts.GetRange(iSet + 1, If(iFrom > 0, iFrom, e) - iSet - 1)
    For j = sets.Count - 4 To 0 Step -1
      If (j = 0 OrElse sets(j - 1).T = ",") AndAlso sets(j + 1).T = "." AndAlso sets(j + 3).T = "=" Then sets.RemoveRange(j, 2)
    Next
    Dim head = ts.GetRange(0, iSet), whr = ts.GetRange(e, ts.Count - e), from = If(iFrom > 0, ts.GetRange(iFrom, e - iFrom), New List(Of Tok))
    If iFrom > 0 Then
      Dim items = ParseFrom(from.GetRange(1, from.Count - 1)), tg = Name(head.Last()), k = items.FindIndex(Function(x) x.Tbl.Count = 1 AndAlso (Name(x.Tbl(0)) = tg OrElse (x.Als IsNot Nothing AndAlso Name(x.Als) = tg)))
      If k >= 0 Then
        Dim tgt = items(k), moved As New List(Of Tok)
        items.RemoveAt(k)
        If k = 0 AndAlso items.Count > 0 Then items(0).Join.Clear() : tgt.OnC = items(0).OnC : items(0).OnC = Nothing
        If tgt.OnC IsNot Nothing Then moved.Add(P("(")) : moved.AddRange(tgt.OnC) : moved.Add(P(")"))
        head = New List(Of Tok) From {ts(0)}
        head.AddRange(tgt.Tbl)
        If tgt.Als IsNot Nothing Then head.AddRange({W("AS"), tgt.Als})
        from = New List(Of Tok)
        For Each it In items
          If from.Count = 0 Then from.Add(W("FROM")) Else from.AddRange(it.Join)
          from.AddRange(it.Tbl)
          If it.Als IsNot Nothing Then from.Add(it.Als)
          If it.OnC IsNot Nothing Then from.Add(W("ON")) : from.AddRange(it.OnC)
        Next
        If moved.Count > 0 Then
          If whr.Count > 0 Then whr.RemoveAt(0) : moved.AddRange({W("AND"), P("(")}) : moved.AddRange(whr) : moved.Add(P(")"))
          whr = moved : whr.Insert(0, W("WHERE"))
        End If
      End If
    End If
    head.Add(W("SET")) : head.AddRange(sets) : head.AddRange(from) : head.AddRange(whr)
    Return head
  End Function

  ''' <summary>One column definition: type (no (max)), COLLATE NOCASE on text, no IDENTITY (ident gets the column), DEFAULT f() in parentheses.</summary>
  Private Function ColumnDef(c As List(Of Tok), ByRef ident As String) As List(Of Tok)
    Dim r As New List(Of Tok) From {c(0), W(c(1).T.Trim(""""c))}, i = 2
    If i < c.Count AndAlso c(i).T = "(" Then
      Dim e = Match(c, i)
      If c(i + 1).U <> "MAX" Then r.AddRange(c.GetRange(i, e - i + 1))
      i = e + 1
    End If
    If {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT"}.Contains(r(1).U) Then r.AddRange({W("COLLATE"), W("NOCASE")})
    While i < c.Count
      Dim u = c(i).U
      If u = "IDENTITY" Then
        ident = Name(c(0)) : r(1) = W("INTEGER")
        i = If(i + 1 < c.Count AndAlso c(i + 1).T = "(", Match(c, i + 1), i) + 1
      ElseIf u = "COLLATE" Then
        i += 2
      ElseIf u = "DEFAULT" AndAlso i + 2 < c.Count AndAlso c(i + 1).K = "w"c AndAlso c(i + 2).T = "(" Then
        Dim e = Match(c, i + 2)
        r.AddRange({c(i), P("(")}) : r.AddRange(c.GetRange(i + 1, e - i)) : r.Add(P(")")) : i = e + 1
      Else
        r.Add(c(i)) : i += 1
      End If
    End While
    For j = r.Count - 2 To 2 Step -1   ' an IDENTITY column filled in by a trigger starts out NULL
      If ident = Name(c(0)) AndAlso r(j).U = "NOT" AndAlso r(j + 1).U = "NULL" Then r.RemoveRange(j, 2)
    Next
    Return r
  End Function

  ''' <summary>CREATE TABLE: column types, no CLUSTERED/WITH (..)/ON [PRIMARY]; IDENTITY becomes the rowid or a trigger.</summary>
  Private Function CreateTable(ts As List(Of Tok)) As List(Of String)
    Dim o = ts.FindIndex(Function(x) x.T = "("), e = Match(ts, o), tbl = ts(o - 1).T, j = o + 1
    Dim outp = ts.GetRange(0, o + 1), idents As New List(Of String), pk As New List(Of String)
    While j < e
      Dim k = Find(ts, ",", j, e), it = ts.GetRange(j, If(k < 0, e, k) - j)
      j = If(k < 0, e, k + 1)
      If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(it(0).U) Then
        If it(0).U = "INDEX" Then Continue While
        Dim w = Find(it, "WITH", 0), pa = Find(it, "PRIMARY", 0)
        If w > 0 Then it.RemoveRange(w, it.Count - w)
        w = Find(it, "ON", 0)
        If w > 0 AndAlso Find(it, "FOREIGN", 0) < 0 Then it.RemoveRange(w, it.Count - w)
        If pa >= 0 Then pk.AddRange(it.Skip(pa).Where(Function(x) x.K = "q"c OrElse (x.K = "w"c AndAlso Not {"PRIMARY", "KEY", "ASC", "DESC"}.Contains(x.U))).Select(Function(x) Name(x)))
      Else
        Dim idc As String = Nothing
        it = ColumnDef(it, idc)
        If idc IsNot Nothing Then idents.Add(idc)
        If Find(it, "PRIMARY", 0) > 0 Then pk.Add(Name(it(0)))
      End If
      If outp.Count > o + 1 Then outp.Add(P(","))
      outp.AddRange(it)
    End While
    outp.Add(P(")"))
    Dim r As New List(Of String) From {Emit(outp)}
    For Each c In idents.Where(Function(x) Not (pk.Count = 1 AndAlso pk(0) = x))
      r.Add($"CREATE TRIGGER ""tr_{tbl.Trim(""""c)}_{c}"" AFTER INSERT ON {tbl} WHEN NEW.""{c}"" IS NULL BEGIN UPDATE {tbl} SET ""{c}""=(SELECT IFNULL(MAX(""{c}""),0)+1 FROM {tbl}) WHERE rowid=NEW.rowid; END")
    Next
    Return r
  End Function
End Module
