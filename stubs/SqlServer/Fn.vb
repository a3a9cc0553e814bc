' Part of the SQL Server stand-in (see Tds.vb): the T-SQL functions SQLite lacks, and value conversions.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>Value conversions and the T-SQL functions registered on every SQLite connection.</summary>
Public Module Fn
  ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
  ReadOnly Fmts As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy/M/d", "yyyy/M/d H:m:s", "yyyy/M/d H:m", "yyyy-M-d H:m:s", "yyyy-M-d", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}
  ReadOnly DateRx As New Regex("^\d{4}[-/]\d{1,2}[-/]\d{1,2}( \d{1,2}:\d\d(:\d\d(\.\d{1,7})?)?)?$")

  Function IsNull(v As Object) As Boolean
    Return v Is Nothing OrElse TypeOf v Is DBNull
  End Function
  Function Str(v As Object) As String
    If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
    If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
    Return Convert.ToString(v, Inv)
  End Function
  Function ToDbl(v As Object) As Double
    If Not TypeOf v Is String Then Return Convert.ToDouble(v, Inv)
    Dim d As Double, s = CStr(v).Trim()
    If s = "" Then Return 0
    If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
    Throw New FormatException($"Conversion failed when converting the varchar value '{s}' to data type numeric.")
  End Function
  Function ToDec(v As Object) As Decimal
    Return If(TypeOf v Is String, CDec(ToDbl(v)), Convert.ToDecimal(v, Inv))
  End Function
  Function ToLong(v As Object) As Long
    Dim l As Long
    If TypeOf v Is Long Then Return v
    If TypeOf v Is String AndAlso Long.TryParse(CStr(v).Trim(), l) Then Return l
    Return CLng(Math.Truncate(ToDbl(v)))
  End Function
  Function FmtDt(d As DateTime) As String
    Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Inv)
  End Function
  ''' <summary>A DateTime from stored text, else Nothing.</summary>
  Function ParseDt(v As Object) As Object
    If IsNull(v) OrElse TypeOf v Is DateTime Then Return If(IsNull(v), Nothing, v)
    Dim s = Str(v).Trim(), d As DateTime
    If DateTime.TryParseExact(s, Fmts, Inv, DateTimeStyles.None, d) OrElse DateTime.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
    Return Nothing
  End Function
  ''' <summary>Date text such as 2024/1/31 [13:05[:10]] in the stored form, as SQL Server compares it with datetime.</summary>
  Function NormDate(s As String) As String
    Return If(DateRx.IsMatch(s), FmtDt(ParseDt(s)), s)
  End Function
  ''' <summary>A TDS parameter value as SQLite stores it.</summary>
  Function ToDb(v As Object) As Object
    If IsNull(v) Then Return DBNull.Value
    If TypeOf v Is Boolean Then Return If(v, 1L, 0L)
    If TypeOf v Is DateTime Then Return FmtDt(v)
    If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
    If TypeOf v Is Decimal Then Return If(v = Decimal.Truncate(v) AndAlso Math.Abs(v) < 9.0E+18, CObj(CLng(v)), CObj(CDbl(v)))
    If TypeOf v Is String Then Return NormDate(v)
    Return v
  End Function

  Private Function Dt(a As Object) As DateTime
    Dim d = ParseDt(a)
    If d Is Nothing Then Throw New FormatException("Conversion failed when converting date and/or time from character string.")
    Return d
  End Function

  Private Function Part(p As Object, a As Object) As Object
    If IsNull(a) Then Return Nothing
    Dim d = Dt(a)
    Select Case LCase(p)
      Case "year", "yy", "yyyy" : Return CLng(d.Year)
      Case "month", "mm", "m" : Return CLng(d.Month)
      Case "hour", "hh" : Return CLng(d.Hour)
      Case "minute", "mi", "n" : Return CLng(d.Minute)
      Case "second", "ss", "s" : Return CLng(d.Second)
    End Select
    ' Any datepart not listed, such as week or weekday, gives the day of the month here, where SQL
    ' Server returns that part or raises an error.
    Return CLng(d.Day)
  End Function

  ''' <summary>CONVERT(type, value[, style]) and CAST(value AS type).</summary>
  Private Function Conv(t As Object, v As Object, style As Object) As Object
    If IsNull(v) Then Return Nothing
    Dim ty = LCase(t), b = ty.Split("("c)(0).Trim(), m = Regex.Match(ty, "\(\s*(\d+)\s*(?:,\s*(\d+))?"), n = If(m.Success, CInt(m.Groups(1).Value), -1)
    Select Case b
      ' Text such as '1.5' is truncated to 1 here, where SQL Server fails to convert it to an
      ' integer.
      Case "int", "integer", "smallint", "tinyint", "bigint" : Return ToLong(v)
      Case "bit" : Return If(LCase(Str(v)) = "true" OrElse (LCase(Str(v)) <> "false" AndAlso ToDbl(v) <> 0), 1L, 0L)
      ' The result is a rounded Double and the precision is never checked, where SQL Server
      ' returns an exact decimal and raises an overflow error when the value does not fit.
      Case "decimal", "numeric" : Return Math.Round(ToDbl(v), If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0), MidpointRounding.AwayFromZero)
      Case "money", "smallmoney", "float", "real" : Return ToDbl(v)
      Case "datetime", "smalldatetime", "datetime2", "date" : Return FmtDt(If(b = "date", Dt(v).Date, Dt(v)))
      Case "char", "varchar", "nchar", "nvarchar"
        Dim s = Str(v), d = If(IsNull(style), Nothing, ParseDt(v))
        If d IsNot Nothing Then
          Dim f = {101, "MM/dd/yyyy", 103, "dd/MM/yyyy", 111, "yyyy/MM/dd", 112, "yyyyMMdd", 8, "HH:mm:ss", 108, "HH:mm:ss", 23, "yyyy-MM-dd", 121, "yyyy-MM-dd HH:mm:ss.fff"}
          Dim k = Array.IndexOf(f, CInt(style))
          ' Styles not in the table, 0 among them, give yyyy-MM-dd HH:mm:ss here, unlike SQL
          ' Server, which has its own format for each style.
          s = CDate(d).ToString(If(k >= 0, f(k + 1), "yyyy-MM-dd HH:mm:ss"), Inv)
        End If
        If n < 0 Then n = 30
        Return If(s.Length > n, s.Substring(0, n), s)
    End Select
    Return v
  End Function

  Private Function SubStr(a As Object, st As Object, ln As Object) As Object
    If IsNull(a) OrElse IsNull(st) OrElse IsNull(ln) Then Return Nothing
    Dim s = Str(a), x = Math.Max(ToLong(st), 1), e = Math.Min(ToLong(st) + ToLong(ln), s.Length + 1)
    Return If(e <= x, "", s.Substring(x - 1, e - x))
  End Function

  Private Function CharIdx(f As Object, a As Object, st As Object) As Object
    If IsNull(f) OrElse IsNull(a) Then Return Nothing
    Dim s = Str(a), k = CInt(Math.Min(Math.Max(ToLong(If(IsNull(st), 1L, st)) - 1, 0), s.Length))
    Return CLng(s.IndexOf(Str(f), k, StringComparison.OrdinalIgnoreCase) + 1)
  End Function

  Private Function LeftRight(a As Object, n As Object, right As Boolean) As Object
    If IsNull(a) OrElse IsNull(n) Then Return Nothing
    ' A negative length gives an empty string here, as in SubStr, where SQL Server raises an
    ' invalid length error.
    Dim s = Str(a), k = CInt(Math.Min(Math.Max(ToLong(n), 0), s.Length))
    Return If(right, s.Substring(s.Length - k), s.Substring(0, k))
  End Function

  ''' <summary>Registers the T-SQL functions that SQLite lacks.</summary>
  Sub Register(db As SqliteConnection)
    db.CreateFunction("getdate", Function() FmtDt(DateTime.Now))
    db.CreateFunction("newid", Function() Guid.NewGuid().ToString().ToUpperInvariant())
    db.CreateFunction("tsql_trancount", Function() CLng(If(Session.Current?.TranCount, 0)))
    db.CreateFunction(Of Object, Object)("len", Function(a) If(IsNull(a), Nothing, CObj(CLng(Str(a).TrimEnd().Length))))
    For Each nm In {"year", "month", "day"}
      db.CreateFunction(Of Object, Object)(nm, Function(a) Part(nm, a))
    Next
    db.CreateFunction(Of Object, Object, Object)("datepart", Function(p, a) Part(p, a))
    db.CreateFunction(Of Object, Object, Object)("charindex", Function(f, a) CharIdx(f, a, 1L))
    db.CreateFunction(Of Object, Object, Object, Object)("charindex", Function(f, a, s) CharIdx(f, a, s))
    db.CreateFunction(Of Object, Object, Object, Object)("substring", Function(a, s, l) SubStr(a, s, l))
    db.CreateFunction(Of Object, Object, Object)("tsql_left", Function(a, n) LeftRight(a, n, False))
    db.CreateFunction(Of Object, Object, Object)("tsql_right", Function(a, n) LeftRight(a, n, True))
    db.CreateFunction(Of Object, Object, Object)("convert_", Function(t, v) Conv(t, v, Nothing))
    db.CreateFunction(Of Object, Object, Object, Object)("convert_", Function(t, v, s) Conv(t, v, s))
  End Sub
End Module
