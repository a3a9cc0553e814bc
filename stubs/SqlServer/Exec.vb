Imports System.Globalization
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
    Function UsVar(s As String) As Buf
        Return U16(s.Length).Raw(Encoding.Unicode.GetBytes(s))
    End Function
    Function Bytes() As Byte()
        Return M.ToArray()
    End Function
    Sub Token(t As Integer, body As Buf)
        B(t).U16(CInt(body.M.Length)).Raw(body.Bytes())
    End Sub
End Class

''' <summary>The TDS type of a result column and how its values are written.</summary>
Public Class ColT
    Public K As String, Size As Integer = 4, Prec As Integer = 18, Scale As Integer, Plp As Boolean
    Public Shared ReadOnly Coll As Byte() = {&H4, &H4, &HD0, 0, 0}   ' Chinese_Taiwan_Stroke_CI_AS
    Shared ReadOnly DtRx As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d{1,7})?$")

    ''' <summary>Type from the declared column type, else read off the values.</summary>
    Shared Function Pick(decl As String, rows As List(Of Object()), i As Integer) As ColT
        Dim c As New ColT, d = If(decl, "").ToLowerInvariant(), b = d.Split("("c)(0).Trim()
        If {"INTEGER", "REAL", "TEXT", "BLOB", ""}.Contains(If(decl, "")) Then
            Dim hI = False, hR = False, hT = False, hB = False, allDt = True
            For Each a In rows
                Dim v = a(i)
                If TypeOf v Is Long Then hI = True
                If TypeOf v Is Double Then hR = True
                If TypeOf v Is Byte() Then hB = True
                If TypeOf v Is String Then hT = True : allDt = allDt AndAlso DtRx.IsMatch(v)
            Next
            b = If(hB, "varbinary", If(hT, If(allDt AndAlso Not hI AndAlso Not hR, "datetime", "nvarchar"), If(hR, "float", If(hI, "int", "nvarchar"))))
        End If
        Select Case b
            Case "int", "integer"
                c.K = "i"
                For Each a In rows
                    If TypeOf a(i) Is Long AndAlso (a(i) > Integer.MaxValue OrElse a(i) < Integer.MinValue) Then c.Size = 8
                Next
            Case "bigint" : c.K = "i" : c.Size = 8
            Case "smallint" : c.K = "i" : c.Size = 2
            Case "tinyint" : c.K = "i" : c.Size = 1
            Case "bit" : c.K = "bit"
            Case "float", "real", "double" : c.K = "f"
            Case "decimal", "numeric"
                c.K = "dec"
                Dim m = Regex.Match(d, "\(\s*(\d+)\s*(?:,\s*(\d+))?")
                If m.Success Then c.Prec = CInt(m.Groups(1).Value) : c.Scale = Val(m.Groups(2).Value)
            Case "money", "smallmoney" : c.K = "m"
            Case "datetime", "smalldatetime", "datetime2", "date" : c.K = "dt"
            Case "binary", "varbinary", "image", "blob", "timestamp", "rowversion" : c.K = "bin"
            Case Else : c.K = "s"
        End Select
        If c.K = "s" OrElse c.K = "bin" Then
            For Each a In rows
                If Not Fn.IsNull(a(i)) AndAlso If(TypeOf a(i) Is Byte(), CType(a(i), Byte()).Length > 8000, Fn.Str(a(i)).Length > 4000) Then c.Plp = True
            Next
        End If
        Return c
    End Function

    Sub WriteInfo(o As Buf)
        Select Case K
            Case "i" : o.B(&H26).B(Size)
            Case "bit" : o.B(&H68).B(1)
            Case "f" : o.B(&H6D).B(8)
            Case "dec" : o.B(&H6A).B(17).B(Prec).B(Scale)
            Case "m" : o.B(&H6E).B(8)
            Case "dt" : o.B(&H6F).B(8)
            Case "s" : o.B(&HE7).U16(If(Plp, &HFFFF, 8000)).Raw(Coll)
            Case Else : o.B(&HA5).U16(If(Plp, &HFFFF, 8000))
        End Select
    End Sub

    Sub WriteVal(o As Buf, v As Object)
        If Not Fn.IsNull(v) Then
            Try
                Select Case K
                    Case "i"
                        Dim l As Long = Fn.ToLong(v)
                        o.B(Size).Raw(BitConverter.GetBytes(l).Take(Size).ToArray()) : Return
                    Case "bit" : o.B(1).B(If(Fn.ToDbl(v) <> 0, 1, 0)) : Return
                    Case "f" : o.B(8).W.Write(Fn.ToDbl(v)) : Return
                    Case "dec"
                        Dim m = Decimal.Truncate(Decimal.Round(Fn.ToDec(v), Scale, MidpointRounding.AwayFromZero) * CDec(10 ^ Scale))
                        Dim bits = Decimal.GetBits(Math.Abs(m))
                        o.B(17).B(If(m < 0, 0, 1)).I32(bits(0)).I32(bits(1)).I32(bits(2)).I32(0) : Return
                    Case "m"
                        Dim l = CLng(Decimal.Round(Fn.ToDec(v) * 10000D))
                        o.B(8).I32(CInt(l >> 32)).W.Write(CUInt(l And &HFFFFFFFFL)) : Return
                    Case "dt"
                        Dim dt = Fn.ParseDt(v)
                        If dt IsNot Nothing Then
                            Dim days = (CDate(dt).Date - #1/1/1900#).Days, ticks = CInt(Math.Round(CDate(dt).TimeOfDay.TotalMilliseconds * 0.3))
                            o.B(8).I32(days).I32(ticks) : Return
                        End If
                    Case Else
                        Dim b = If(K = "bin" AndAlso TypeOf v Is Byte(), v, If(K = "bin", Encoding.UTF8, Encoding.Unicode).GetBytes(Fn.Str(v)))
                        If Plp Then
                            o.I64(b.Length)
                            If b.Length > 0 Then o.I32(b.Length).Raw(b)
                            o.I32(0)
                        Else
                            o.U16(b.Length).Raw(b)
                        End If
                        Return
                End Select
            Catch ex As FormatException
            End Try
        End If
        If K = "s" OrElse K = "bin" Then
            If Plp Then o.I64(-1) Else o.U16(&HFFFF)
        Else
            o.B(0)
        End If
    End Sub
End Class

''' <summary>One client's session: its SQLite connection, transaction and the tokens of the reply being built.</summary>
Partial Public Class Session
    Public Db As SqliteConnection, TranCount As Integer, TranId As Long, NoCount As Boolean, LastError As String
    Public Out As New Buf, LastDone As Long = -1, InProc As Boolean

    Sub OpenDb()
        Db = New SqliteConnection(Program.ConnStr)
        Db.Open()
        NonQuery("PRAGMA busy_timeout=30000")
        If Program.MemDb Then NonQuery("PRAGMA read_uncommitted=1")
        Fn.Register(Db, Me)
        If Client IsNot Nothing Then SQLitePCL.raw.sqlite3_progress_handler(Db.Handle, 10000, Function(u) If(Client.Client.Poll(0, Net.Sockets.SelectMode.SelectRead), 1, 0), Nothing)
    End Sub

    Sub NonQuery(sql As String)
        Using c = Db.CreateCommand()
            c.CommandText = sql : c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A command for SQL text, binding each @name it uses from the parameters (names match case-insensitively).</summary>
    Function Cmd(sql As String, pars As Dictionary(Of String, Object)) As SqliteCommand
        Dim c = Db.CreateCommand()
        c.CommandText = sql
        For Each t In TSql.Lex(sql)
            If t.K = "v"c AndAlso Not t.T.StartsWith("@@") AndAlso Not c.Parameters.Contains(t.T) Then
                Dim v As Object = Nothing
                If pars Is Nothing OrElse Not pars.TryGetValue(t.T, v) Then Throw New SqlErr(137, $"Must declare the scalar variable ""{t.T}"".")
                c.Parameters.AddWithValue(t.T, v)
            End If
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
            ElseIf st.Cond IsNot Nothing Then
                Using c = Cmd("SELECT CASE WHEN " & TSql.Emit(TSql.Generic(st.Cond)) & " THEN 1 ELSE 0 END", pars)
                    If CLng(c.ExecuteScalar()) = 1 Then
                        RunList(st.Body, pars)
                    ElseIf st.Els IsNot Nothing Then
                        RunList(st.Els, pars)
                    End If
                End Using
            Else
                RunList(st.Body, pars)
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
            Case "SAVE", "USE", "PRINT", "DECLARE", "EXEC", "EXECUTE", "GO", "RETURN", "RAISERROR" : Return
        End Select
        Dim code = Array.IndexOf({"SELECT", "WITH", "INSERT", "DELETE", "UPDATE"}, f), count = -1, rows = False
        For Each sql In TSql.Rewrite(ts)
            Using c = Cmd(sql, pars), r = c.ExecuteReader()
                If r.FieldCount > 0 Then WriteRows(r) : rows = True Else count = r.RecordsAffected
            End Using
        Next
        If Not rows Then Done(If(code >= 2, &H10, 0), If(code >= 2, &HC1 + code, 0), Math.Max(count, 0))
    End Sub

    ''' <summary>Writes a DONE (DONEINPROC inside sp_executesql) with the more-results bit; the batch end clears it on the last.</summary>
    Sub Done(st As Integer, cmd As Integer, cnt As Long)
        If NoCount Then st = st And Not &H10
        LastDone = Out.M.Length + 1
        Out.B(If(InProc, &HFF, &HFD)).U16(st Or 1).U16(cmd).I64(cnt)
    End Sub

    Sub WriteRows(r As SqliteDataReader)
        Dim n = r.FieldCount, decl(n - 1) As String, rows As New List(Of Object())
        For i = 0 To n - 1
            Try
                decl(i) = r.GetDataTypeName(i)
            Catch ex As Exception
            End Try
        Next
        If decl.Any(Function(x) {"decimal", "numeric"}.Contains(If(x, "").Trim().ToLowerInvariant())) Then
            Dim sch = r.GetSchemaTable()   ' the reader drops "(p,s)" from declared types: read them from the table
            For i = 0 To n - 1
                If Not {"decimal", "numeric"}.Contains(If(decl(i), "").Trim().ToLowerInvariant()) OrElse IsDBNull(sch.Rows(i)("BaseTableName")) Then Continue For
                Using c = Db.CreateCommand()
                    c.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name=@c COLLATE NOCASE"
                    c.Parameters.AddWithValue("@t", sch.Rows(i)("BaseTableName")) : c.Parameters.AddWithValue("@c", sch.Rows(i)("BaseColumnName"))
                    decl(i) = If(c.ExecuteScalar(), decl(i))
                End Using
            Next
        End If
        While r.Read()
            Dim a(n - 1) As Object
            r.GetValues(a) : rows.Add(a)
        End While
        Dim cols(n - 1) As ColT
        Out.B(&H81).U16(n)
        For i = 0 To n - 1
            cols(i) = ColT.Pick(decl(i), rows, i)
            Out.I32(0).U16(9)
            cols(i).WriteInfo(Out)
            Dim nm = r.GetName(i)
            Out.BVar(If(nm.Length > 128, nm.Substring(0, 128), nm))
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
            If AutoCommit() Then NonQuery("BEGIN")
            TranId += 1 : EnvTran(8, TranId, 0)
        End If
        TranCount += 1
    End Sub

    Sub EndTran(commit As Boolean)
        If TranCount = 0 Then Throw New SqlErr(If(commit, 3902, 3903), $"The {If(commit, "COMMIT", "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If commit AndAlso TranCount > 1 Then TranCount -= 1 : Return
        If Not AutoCommit() Then NonQuery(If(commit, "COMMIT", "ROLLBACK"))
        TranCount = 0 : EnvTran(If(commit, 9, 10), 0, TranId)
    End Sub

    ''' <summary>After an error: when SQLite ended the transaction itself, tell the client it was rolled back.</summary>
    Sub SyncTran()
        If TranCount > 0 AndAlso AutoCommit() Then TranCount = 0 : EnvTran(10, 0, TranId)
    End Sub

    Sub EnvTran(typ As Integer, nw As Long, old As Long)
        Dim b = New Buf().B(typ)
        If nw <> 0 Then b.B(8).I64(nw) Else b.B(0)
        If old <> 0 Then b.B(8).I64(old) Else b.B(0)
        Out.Token(&HE3, b)
    End Sub

    Sub WriteErr(num As Integer, msg As String)
        Out.Token(&HAA, New Buf().I32(num).B(1).B(16).UsVar(msg).BVar("SQLSTANDIN").BVar("").I32(1))
    End Sub

    ''' <summary>SQLite's errors as SQL Server's numbers.</summary>
    Shared Function MapErr(ex As Exception) As SqlErr
        If TypeOf ex Is SqlErr Then Return ex
        Dim m = ex.Message, g As Match
        g = Regex.Match(m, "no such table: (?:main\.)?([^'\s]+)")
        If g.Success Then Return New SqlErr(208, $"Invalid object name '{g.Groups(1).Value}'.")
        g = Regex.Match(m, "(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.")
        If g.Success Then Return New SqlErr(2627, $"Violation of PRIMARY KEY constraint 'PK_{g.Groups(1).Value}'. Cannot insert duplicate key in object 'dbo.{g.Groups(1).Value}'.")
        g = Regex.Match(m, "no such column: ([^'\s]+)")
        If g.Success Then Return New SqlErr(207, $"Invalid column name '{g.Groups(1).Value}'.")
        g = Regex.Match(m, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If g.Success Then Return New SqlErr(515, $"Cannot insert the value NULL into column '{g.Groups(2).Value}', table 'dbo.{g.Groups(1).Value}'; column does not allow nulls.")
        g = Regex.Match(m, "Conversion failed[^']*")
        If g.Success Then Return New SqlErr(245, g.Value)
        Return New SqlErr(50000, m)
    End Function
End Class
