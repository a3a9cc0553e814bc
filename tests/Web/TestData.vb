''' <summary>
''' Data of other modules (people, units, payment lines) and of the settings pages that the page tests need,
''' inserted by the tests themselves. Each call replaces rows with the same keys, so a test can run again.
''' </summary>
Public Module TestData

    ''' <summary>Runs T-SQL with name/value parameters ("@a", 1, ...) on the test database.</summary>
    Public Sub Sql(ByVal text As String, ByVal ParamArray pars() As Object)
        ToolsFun.LibSql.Exec(text, Nothing, Nothing, Nothing, pars)
    End Sub

    ''' <summary>Reads a query into a table.</summary>
    Public Function Rows(ByVal text As String, ByVal ParamArray pars() As Object) As DataTable
        Return ToolsFun.LibSql.GetDT(text, pars)
    End Function

    ''' <summary>A person (who signs in with usrNo) in a unit.</summary>
    Public Sub AddPerson(ByVal usrNo As String, ByVal usrName As String, ByVal dptCode As String, ByVal dptName As String)
        Sql("DELETE FROM basDept WHERE dptCode=@d; INSERT INTO basDept (dptCode, dptName) VALUES (@d, @dn);" &
            "DELETE FROM basUser WHERE usrNo=@u; INSERT INTO basUser (usrNo, usrName, dptCode) VALUES (@u, @un, @d)",
            "@d", dptCode, "@dn", dptName, "@u", usrNo, "@un", usrName)
    End Sub

    ''' <summary>A custodian: a category and a roster of a cash kind kept by a person (by name).</summary>
    Public Sub AddCustodian(ByVal kind As String, ByVal usrName As String, ByVal csCode As String, ByVal crCode As String, Optional ByVal unitPass As String = "0")
        Sql("DELETE FROM cashSort WHERE csCode=@cs; INSERT INTO cashSort (csCode, csName, csKind) VALUES (@cs, @csn, @k);" &
            "DELETE FROM cashRoster WHERE crCode=@cr; INSERT INTO cashRoster (crCode, crName) VALUES (@cr, @crn);" &
            "DELETE FROM cashKindUser WHERE cskKind=@k AND cskUser=@u AND csCode=@cs;" &
            "INSERT INTO cashKindUser (cskKind, cskUser, csCode, crCode, cskStatus, cskUnitPassFlag) VALUES (@k, @u, @cs, @cr, '1', @up)",
            "@cs", csCode, "@csn", "類別" & csCode, "@cr", crCode, "@crn", "帳戶" & crCode, "@k", kind, "@u", usrName, "@up", unitPass)
    End Sub

    ''' <summary>A paid payment line: voucher (acmYear, acmNo) with one line and one payment, kept by a work user.</summary>
    Public Sub AddPaymentLine(ByVal year As Integer, ByVal acmNo As Integer, ByVal wordNum As String, ByVal workUser As String, ByVal money As Decimal, Optional ByVal unitNo As String = "U01")
        Sql("DELETE FROM actMain WHERE acmYear=@y AND acmNo=@n; INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUserNo, acmDate) VALUES (@y, @n, @w, @u, GETDATE());" &
            "DELETE FROM actVoucher WHERE acmYear=@y AND acmNo=@n; INSERT INTO actVoucher (acmYear, acmNo, acvNo, acvMemo, acvMoney) VALUES (@y, @n, 1, @w, @m);" &
            "DELETE FROM actPay WHERE acmYear=@y AND acmNo=@n; INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpBgtUnitNo, acpMoney, acpPayDate) VALUES (@y, @n, @y, @n, @d, @m, GETDATE());" &
            "DELETE FROM actPayVisa WHERE acmYear=@y AND acmNo=@n; INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acvPassMoney) VALUES (@y, @n, 1, @y, @n, @m)",
            "@y", year, "@n", acmNo, "@w", wordNum, "@u", workUser, "@m", money, "@d", unitNo)
    End Sub

End Module
