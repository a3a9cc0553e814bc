' Part of the SQL Server stand-in (see Tds.vb): runs statements on SQLite, types result columns, transactions.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>A server error with SQL Server's number.</summary>
Public Class SqlErr
  Inherits Exception
  Public Num As Integer
  Public Sub New(n As Integer, m As String)
    MyBase.New(m) : Num = n
  End Sub
End Class

''' <summary>Little-endian byte builder for TDS tokens.</summary>
Public Class Buf
  Public M As New MemoryStream, W As BinaryWriter
  Public Sub New()
    W = New BinaryWriter(M)
  End Sub
  Function B(v As Integer) As Buf
    W.Write(CByte(v And 255)) : Return Me
  End Function
  Function U16(v As Integer) As Buf
    W.Write(CUShort(v And &HFFFF)) : Return Me
  End Function
  Function I32(v As Integer) As Buf
    W.Write(v) : Return Me
  End Function
  Function I64(v As Long) As Buf
    W.Write(v) : Return Me
  End Function
  Function Raw(b() As Byte) As Buf
    W.Write(b) : Return Me
  End Function
  Function BVar(s As String) As Buf
    Return B(s.Length).Raw(Encoding.Unicode.GetBytes(s))
  End Function
  Function Bytes() As Byte()
    Return M.ToArray()
  End Function
  Sub Token(t As Integer, body As Buf)
    B(t).U16(CInt(body.M.Length)).Raw(body.Bytes())
  End Sub
End Class

''' <summary>The TDS type of a result column (K: INTN, BITN, FLTN, DECIMALN, MONEYN, DATETIMN, NVARCHAR, VARBINARY) and its values.</summary>
Public Class ColT
  Public K As Integer, Size As Integer = 8, Prec As Integer = 18, Scale As Integer, Plp As Boolean
  Public Shared ReadOnly Coll As Byte() = {&H4, &H4, &HD0, 0, 0}   ' Chinese_Taiwan_Stroke_CI_AS
  Shared ReadOnly DtRx As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d{1,7})?$")

  ''' <summary>Type from the declared column type, else read off the values.</summary>
  Shared Function Pick(decl As String, rows As List(Of Object()), i As Integer) As ColT
    Dim c As New ColT, d = If(decl, "").ToLowerInvariant(), b = d.Split("("c)(0).Trim(), vs = rows.Select(Function(a) a(i))
    If {"INTEGER", "REAL", "TEXT", "BLOB", ""}.Contains(If(decl, "")) Then
      Dim hT = vs.Any(Function(v) TypeOf v Is String), hN = vs.Any(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double)
      b = If(vs.Any(Function(v) TypeOf v Is Byte()), "blob", If(hT, If(Not hN AndAlso vs.All(Function(v) Fn.IsNull(v) OrElse DtRx.IsMatch(Fn.Str(v))), "datetime", "nvarchar"),
        If(vs.Any(Function(v) TypeOf v Is Double), "float", If(hN, "int", "nvarchar"))))
    End If
    c.K = &H26
    Select Case b
      Case "int", "integer" : c.Size = If(vs.Any(Function(v) TypeOf v Is Long AndAlso (v > Integer.MaxValue OrElse v < Integer.MinValue)), 8, 4)
      Case "smallint" : c.Size = 2
      Case "tinyint" : c.Size = 1
      Case "bigint"
      Case "bit" : c.K = &H68 : c.Size = 1
      Case "float", "real" : c.K = &H6D
      Case "money", "smallmoney" : c.K = &H6E
      Case "datetime", "smalldatetime", "datetime2", "date" : c.K = &H6F
      Case "binary", "varbinary", "image", "blob" : c.K = &HA5
      Case "decimal", "numeric"
        c.K = &H6A : c.Size = 17
        Dim m = Regex.Match(d, "\(\s*(\d+)\s*(?:,\s*(\d+))?")
        If m.Success Then c.Prec = CInt(m.Groups(1).Value) : c.Scale = Val(m.Groups(2).Value)
      Case Else : c.K = &HE7
    End Select
    c.Plp = c.K > &HA0 AndAlso vs.Any(Function(v) Not Fn.IsNull(v) AndAlso If(TypeOf v Is Byte(), CType(v, Byte()).Length > 8000, Fn.Str(v).Length > 4000))
    Return c
  End Function

  Sub WriteInfo(o As Buf)
    o.B(K)
    If K > &HA0 Then o.U16(If(Plp, &HFFFF, 8000)) Else o.B(Size)
    If K = &HE7 Then o.Raw(Coll)
    If K = &H6A Then o.B(Prec).B(Scale)
  End Sub

  Sub WriteVal(o As Buf, v As Object)
    Dim b() As Byte = Nothing
    Try
      If Not Fn.IsNull(v) Then
        Select Case K
          Case &H26 : b = BitConverter.GetBytes(Fn.ToLong(v)).Take(Size).ToArray()
          Case &H68 : b = New Byte() {If(Fn.ToDbl(v) <> 0, 1, 0)}
          Case &H6D : b = BitConverter.GetBytes(Fn.ToDbl(v))
          Case &H6A
            Dim x = Decimal.Round(Fn.ToDec(v), Scale, MidpointRounding.AwayFromZero), g = Decimal.GetBits(Decimal.Truncate(Math.Abs(x) * CDec(10 ^ Scale)))
            b = New Buf().B(If(x < 0, 0, 1)).I32(g(0)).I32(g(1)).I32(g(2)).I32(0).Bytes()
          Case &H6E
            Dim l = BitConverter.GetBytes(CLng(Decimal.Round(Fn.ToDec(v) * 10000D)))
            b = l.Skip(4).Concat(l.Take(4)).ToArray()
          Case &H6F
            Dim dt = Fn.ParseDt(v)
            If dt IsNot Nothing Then b = New Buf().I32((CDate(dt).Date - #1/1/1900#).Days).I32(CInt(Math.Round(CDate(dt).TimeOfDay.TotalMilliseconds * 0.3))).Bytes()
          Case &HA5 : b = If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(Fn.Str(v)))
          Case Else : b = Encoding.Unicode.GetBytes(Fn.Str(v))
        End Select
      End If
    Catch ex As FormatException   ' a value SQLite holds that the column's type cannot show goes out as NULL
    End Try
    If K < &HA0 Then
      If b Is Nothing Then o.B(0) Else o.B(b.Length).Raw(b)
    ElseIf Plp Then   ' PLP: total length, one chunk, terminator
      If b Is Nothing Then o.I64(-1) Else o.I64(b.Length)
      If b IsNot Nothing AndAlso b.Length > 0 Then o.I32(b.Length).Raw(b)
      If b IsNot Nothing Then o.I32(0)
    ElseIf b Is Nothing Then
      o.U16(&HFFFF)
    Else
      o.U16(b.Length).Raw(b)
    End If
  End Sub
End Class

''' <summary>One client's session: the shared SQLite connection, its transaction (a savepoint) and the tokens of the reply being built.</summary>
Partial Public Class Session
  Public Db As SqliteConnection, InSavepoint As Boolean, TranCount As Integer, TranId As Long, NoCount As Boolean, LastError As String
  ''' <summary>The client whose request runs now (requests run one at a time, under Program.Gate).</summary>
  Public Shared Current As Session
  Public Out As New Buf, LastDone As Long = -1, InProc As Boolean
  Shared ReadOnly Errs As String() = {"no such table: (?:main\.)?([^'\s]+)", "208", "Invalid object name '$1'.",
    "(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.", "2627", "Violation of PRIMARY KEY constraint 'PK_$1'. Cannot insert duplicate key in object 'dbo.$1'.",
    "no such column: ([^'\s]+)", "207", "Invalid column name '$1'.",
    "NOT NULL constraint failed: (\w+)\.(\w+)", "515", "Cannot insert the value NULL into column '$2', table 'dbo.$1'; column does not allow nulls.",
    "(Conversion failed[^']*)", "245", "$1"}

  Sub OpenDb()
    ' all clients share the keeper's connection (one SQLite writer, as a page may write on a second connection
    ' while its own transaction is open); each client's transaction is a savepoint of its own
    If Client IsNot Nothing Then Db = Program.Keeper.Db : Return
    Db = New SqliteConnection(Program.ConnStr)
    Db.Open()
    NonQuery("PRAGMA busy_timeout=30000")
    Fn.Register(Db)
  End Sub

  Sub NonQuery(sql As String)
    Using c = Db.CreateCommand()
      c.CommandText = sql : c.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>A command for SQL text, binding each @name it uses from the parameters (names match case-insensitively).</summary>
  Function Cmd(sql As String, pars As Dictionary(Of String, Object)) As SqliteCommand
    If TranCount > 0 AndAlso Not InSavepoint Then NonQuery("SAVEPOINT s" & Spid) : InSavepoint = True
    Dim c = Db.CreateCommand(), v As Object = Nothing
    c.CommandText = sql
    For Each t In TSql.Lex(sql).Where(Function(x) x.K = "v"c AndAlso Not x.T.StartsWith("@@"))
      If c.Parameters.Contains(t.T) Then Continue For
      If pars Is Nothing OrElse Not pars.TryGetValue(t.T, v) Then Throw New SqlErr(137, $"Must declare the scalar variable ""{t.T}"".")
      c.Parameters.AddWithValue(t.T, v)
    Next
    Return c
  End Function

  ''' <summary>Runs a T-SQL batch, writing its tokens; on failure writes an ERROR token and returns False.</summary>
  Function RunBatch(sql As String, pars As Dictionary(Of String, Object)) As Boolean
    Try
      RunList(TSql.Split(TSql.Lex(sql), 0), pars)
      Return True
    Catch ex As Exception
      Dim e = MapErr(ex)
      LastError = e.Num & ": " & e.Message
      WriteErr(e.Num, e.Message)
      SyncTran()
      Return False
    End Try
  End Function

  Sub RunList(sts As List(Of Stmt), pars As Dictionary(Of String, Object))
    For Each st In sts
      If st.Toks IsNot Nothing Then
        RunOne(st.Toks, pars)
      ElseIf st.Cond Is Nothing Then
        RunList(st.Body, pars)
      Else
        Using c = Cmd("SELECT CASE WHEN " & TSql.Emit(TSql.Generic(st.Cond)) & " THEN 1 ELSE 0 END", pars)
          RunList(If(CLng(c.ExecuteScalar()) = 1, st.Body, If(st.Els, New List(Of Stmt))), pars)
        End Using
      End If
    Next
  End Sub

  Sub RunOne(ts As List(Of Tok), pars As Dictionary(Of String, Object))
    Dim f = ts(0).U
    Select Case f
      Case "BEGIN" : BeginTran() : Done(0, 0, 0) : Return
      Case "COMMIT", "ROLLBACK" : EndTran(f = "COMMIT") : Done(0, 0, 0) : Return
      Case "SET"
        If ts.Count > 2 AndAlso ts(1).U = "NOCOUNT" Then NoCount = ts(2).U = "ON"
        Return
      Case "SAVE", "USE", "PRINT", "DECLARE", "EXEC", "EXECUTE", "RETURN" : Return
    End Select
    Dim code = Array.IndexOf({"SELECT", "WITH", "INSERT", "DELETE", "UPDATE"}, f), count = 0, rows = False
    For Each sql In TSql.Rewrite(ts)
      Using c = Cmd(sql, pars), r = c.ExecuteReader()
        If r.FieldCount > 0 Then WriteRows(r) : rows = True Else count = r.RecordsAffected
      End Using
    Next
    If Not rows Then Done(If(code >= 2, &H10, 0), If(code >= 2, &HC1 + code, 0), count)
  End Sub

  ''' <summary>Writes a DONE (DONEINPROC inside sp_executesql) with the more-results bit; the batch end clears it on the last.</summary>
  Sub Done(st As Integer, cmd As Integer, cnt As Long)
    LastDone = Out.M.Length + 1
    Out.B(If(InProc, &HFF, &HFD)).U16(If(NoCount, st And Not &H10, st) Or 1).U16(cmd).I64(cnt)
  End Sub

  ''' <summary>A result set: COLMETADATA, ROWs, DONE with the row count.</summary>
  Sub WriteRows(r As SqliteDataReader)
    Dim n = r.FieldCount, decl = Enumerable.Range(0, n).Select(Function(i) r.GetDataTypeName(i)).ToArray(), rows As New List(Of Object())
    For i = 0 To n - 1   ' the reader drops "(p,s)" from declared types: decimals read theirs from the table
      If Not {"decimal", "numeric"}.Contains(decl(i).Trim().ToLowerInvariant()) Then Continue For
      Dim sch = r.GetSchemaTable().Rows(i)
      Using c = Cmd("SELECT type FROM pragma_table_info(@t) WHERE name=@c COLLATE NOCASE", New Dictionary(Of String, Object) From {{"@t", sch("BaseTableName")}, {"@c", sch("BaseColumnName")}})
        decl(i) = If(c.ExecuteScalar(), decl(i))
      End Using
    Next
    While r.Read()
      Dim a(n - 1) As Object
      r.GetValues(a) : rows.Add(a)
    End While
    Dim cols = Enumerable.Range(0, n).Select(Function(i) ColT.Pick(decl(i), rows, i)).ToArray()
    Out.B(&H81).U16(n)
    For i = 0 To n - 1
      Out.I32(0).U16(9)
      cols(i).WriteInfo(Out)
      Out.BVar(Left(r.GetName(i), 128))
    Next
    For Each a In rows
      Out.B(&HD1)
      For i = 0 To n - 1 : cols(i).WriteVal(Out, a(i)) : Next
    Next
    Done(&H10, &HC1, rows.Count)
  End Sub

  Function AutoCommit() As Boolean
    Return SQLitePCL.raw.sqlite3_get_autocommit(Db.Handle) <> 0
  End Function

  Sub BeginTran()
    If TranCount = 0 Then
      TranId += 1 : EnvTran(8, TranId, 0)   ' the savepoint is taken at the transaction's first statement
    End If
    TranCount += 1
  End Sub

  Sub EndTran(commit As Boolean)
    If TranCount = 0 Then Throw New SqlErr(If(commit, 3902, 3903), $"The {If(commit, "COMMIT", "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.")
    If commit AndAlso TranCount > 1 Then TranCount -= 1 : Return
    EndSavepoint(commit)
    TranCount = 0 : EnvTran(If(commit, 9, 10), 0, TranId)
  End Sub

  ''' <summary>Commits (releases) or rolls back this client's savepoint, if it still stands.</summary>
  Sub EndSavepoint(commit As Boolean)
    If Not InSavepoint OrElse AutoCommit() Then InSavepoint = False : Return
    InSavepoint = False
    Try
      If Not commit Then NonQuery("ROLLBACK TO s" & Spid)
      NonQuery("RELEASE s" & Spid)
    Catch ex As SqliteException
    End Try
  End Sub

  ''' <summary>After an error: when SQLite ended the transaction itself, tell the client it was rolled back.</summary>
  Sub SyncTran()
    If TranCount > 0 AndAlso InSavepoint AndAlso AutoCommit() Then TranCount = 0 : InSavepoint = False : EnvTran(10, 0, TranId)
  End Sub

  ''' <summary>ENVCHANGE begin (8), commit (9) or rollback (10) with the 8-byte transaction descriptor.</summary>
  Sub EnvTran(typ As Integer, nw As Long, old As Long)
    Dim b = New Buf().B(typ)
    If nw <> 0 Then b.B(8).I64(nw) Else b.B(0)
    If old <> 0 Then b.B(8).I64(old) Else b.B(0)
    Out.Token(&HE3, b)
  End Sub

  Sub WriteErr(num As Integer, msg As String)
    Out.Token(&HAA, New Buf().I32(num).B(1).B(16).U16(msg.Length).Raw(Encoding.Unicode.GetBytes(msg)).BVar("SQLSTANDIN").BVar("").I32(1))
  End Sub

  ''' <summary>SQLite's errors as SQL Server's numbers (50000 for the rest).</summary>
  Shared Function MapErr(ex As Exception) As SqlErr
    If TypeOf ex Is SqlErr Then Return ex
    For k = 0 To Errs.Length - 1 Step 3
      Dim g = Regex.Match(ex.Message, Errs(k))
      If g.Success Then Return New SqlErr(CInt(Errs(k + 1)), g.Result(Errs(k + 2)))
    Next
    Return New SqlErr(50000, ex.Message)
  End Function
End Class
