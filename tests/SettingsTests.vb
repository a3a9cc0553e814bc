Imports DB.Cash.DAT

''' <summary>Rules of CtrlSet / CashKind: category and roster lists, kind users, order numbers, pass users.</summary>
Public Class SettingsTests

    ''' <summary>Runs a write on a connection and transaction of its own, as the pages do, and commits.</summary>
    Private Shared Function InTran(ByVal f As Func(Of SqlConnection, SqlTransaction, String)) As String
        ' f gets the open connection and its transaction, and the commit happens only after f
        ' returns. If f throws, disposing the connection drops the uncommitted work.
        Using cn As SqlConnection = ToolsFun.MsDbFun.NewConn()
            cn.Open()
            Dim tr As SqlTransaction = cn.BeginTransaction()
            Dim r As String = f(cn, tr)
            ' Commit precedes Return so later queries, on their own connections, see the write.
            tr.Commit()
            Return r
        End Using
    End Function

    ''' <summary>This test's own codes (SK...) in a list; other tests' rows may stand beside them.</summary>
    Private Shared Function Codes(ByVal dt As DataTable, ByVal col As String) As String
        ' Keeps codes starting with SK in any case, in table order, so rows of other tests do not
        ' affect the assertion.
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(col) & "").Where(Function(c) c.StartsWith("SK", StringComparison.OrdinalIgnoreCase)))
    End Function

    <Fact>
    Public Sub KindUserDrivesCategoryAndRosterLists()
        ' Old rows of kind S1 and of these codes are cleared so a rerun starts empty. Two S1
        ' categories and two rosters are then seeded.
        Sql("DELETE FROM cashKindUser WHERE cskKind='S1'")
        Sql("DELETE FROM cashSort WHERE csCode IN ('SKa','SKb')")
        Sql("DELETE FROM cashRoster WHERE crCode IN ('SKr1','SKr2')")
        Sql("INSERT INTO cashSort (csCode, csName, csKind) VALUES ('SKa','Sort A','S1')")
        Sql("INSERT INTO cashSort (csCode, csName, csKind) VALUES ('SKb','Sort B','S1')")
        Sql("INSERT INTO cashRoster (crCode, crName) VALUES ('SKr1','Roster 1')")
        Sql("INSERT INTO cashRoster (crCode, crName) VALUES ('SKr2','Roster 2')")

        ' Links skUser1 to category SKa with roster SKr1 in a committed transaction; "Y" reports
        ' the insert.
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.InsertCashKindUserData("S1", "skUser1", "SKa", "SKr1", , cn, tr)))
        ' unfiltered (no name / empty name) against the user's own list
        Assert.Equal("SKa,SKb", Codes(CtrlSet.GetCashCsDT("S1"), "csCode"))
        ' An empty name behaves like no name and lists every S1 category.
        Assert.Equal("SKa,SKb", Codes(CtrlSet.GetCashCsDT("S1", ""), "csCode"))
        Assert.Equal("SKa", Codes(CtrlSet.GetCashCsDT("S1", "skUser1"), "csCode"))
        ' An unknown user gets no category.
        Assert.Equal("", Codes(CtrlSet.GetCashCsDT("S1", "skNobody"), "csCode"))
        ' The user's roster for SKa is SKr1. SKb has no kind user and so has none.
        Assert.Equal("SKr1", Codes(CtrlSet.GetCashCrDT("S1", "skUser1", , , , , , , "SKa"), "crCode"))
        Assert.Equal("", Codes(CtrlSet.GetCashCrDT("S1", , , , , , , , "SKb"), "crCode"))
        Dim ku As DataTable = CtrlSet.GetCashKindUserDT("S1", "skUser1", , , )
        ' A new kind user's status starts at "0".
        Assert.Equal("skUser1|SKa|Sort A|SKr1|0", ku.Rows(0)("cskUser") & "|" & ku.Rows(0)("csCode") & "|" & ku.Rows(0)("csName") & "|" & ku.Rows(0)("crCode") & "|" & ku.Rows(0)("cskStatus"))
        ' CashKind reads back the same link.
        Assert.Equal(1, CashKind.GetCashKindDT("S1", Nothing, "skUser1").Select("crCode='SKr1' AND cskKind='S1' AND cskUser='skUser1' AND csCode='SKa'").Length)

        ' The update moves skUser1 to SKb with SKr2, and both the category list and the roster
        ' list follow.
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.UpdateCashKindUserData("S1", "skUser1", "SKb", "SKr2", , , , cn, tr)))
        Assert.Equal("SKb", Codes(CtrlSet.GetCashCsDT("S1", "skUser1"), "csCode"))
        Assert.Equal("SKr2", Codes(CtrlSet.GetCashKindUserDT("S1"), "crCode"))
        ' Updating a user that has no row returns "N".
        Assert.Equal("N", InTran(Function(cn, tr) CtrlSet.UpdateCashKindUserData("S1", "skNobody", "SKb", "SKr2", , , , cn, tr)))

        ' A delete must name the current category. SKa, left by the update, gives "N"; SKb gives
        ' "Y" and leaves no S1 user.
        Assert.Equal("N", InTran(Function(cn, tr) CtrlSet.DeleteCashKindUserData("S1", "skUser1", "SKa", , cn, tr)))
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.DeleteCashKindUserData("S1", "skUser1", "SKb", , cn, tr)))
        Assert.Equal(0, CtrlSet.GetCashKindUserDT("S1").Rows.Count)
    End Sub

    <Fact>
    Public Sub OrderNumberFollowsInsertsAndDeletes()
        ' Only kind S2 is cleared, and with no rows the next number is 1.
        Sql("DELETE FROM cashOrderNo WHERE cnKind='S2'")
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 901, "SKa", "SKr1", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Two numbers are inserted for phase 1, year 901 and SKa, one in a transaction and one on
        ' the method's own connection, so the next number becomes 3.
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.InsertCashOrderNoData("SKa", "1", "S2", 5, 901, 1, "901001", Nothing, cn, tr)))
        Assert.Equal("Y", CtrlSet.InsertCashOrderNoData("SKa", "1", "S2", 6, 901, 2))
        Assert.Equal(3, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 901, "SKa"))
        ' counted per phase, year and category
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("2", "S2", "skUser2", 901, "SKa"))
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 902, "SKa"))
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 901, "SKb"))
        ' delete takes (year, number); an empty category matches any
        Assert.Equal("Y", CtrlSet.DeleteCashOrderNoData("SKa", "1", "S2", 901, 6))
        ' Deleting number 6 brings the next number back to 2.
        Assert.Equal(2, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 901, "SKa"))
        Assert.Equal("Y", CtrlSet.DeleteCashOrderNoData("", "1", "S2", 901, 5))
        Assert.Equal(1, CtrlSet.GetMaxCnOrderNoData("1", "S2", "skUser2", 901, "SKa"))
    End Sub

    <Fact>
    Public Sub PassUsersListAndReplace()
        ' Clears kind S3's pass users and kind users and category SKc, then links skUser3 to SKc
        ' with an empty roster.
        Sql("DELETE FROM cashKindUserPass WHERE cskKind='S3'")
        Sql("DELETE FROM cashKindUser WHERE cskKind='S3'")
        Sql("DELETE FROM cashSort WHERE csCode='SKc'")
        Sql("INSERT INTO cashSort (csCode, csName, csKind) VALUES ('SKc','Sort C','S3')")
        Sql("INSERT INTO cashKindUser (cskKind, cskUser, csCode, crCode) VALUES ('S3','skUser3','SKc','')")
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.InsertUserPassData("S3", "skUser3", "skPass2", , cn, tr)))
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.InsertUserPassData("S3", "skUser3", "skPass1", , cn, tr)))
        ' The pass users were inserted as skPass2, then skPass1, but they list as skPass1,skPass2.
        Assert.Equal("skPass1,skPass2", Codes(CtrlSet.GetSelectUserPassData("S3", "skUser3"), "cupPassUser"))
        ' the pass user sees the kind user's categories
        Dim su As DataTable = CtrlSet.GetCashSortUserDT(, "S3", "skPass1")
        ' The pass user's row gives the kind user's category, the category name and the kind user
        ' as csuUser.
        Assert.Equal("SKc|Sort C|skUser3", su.Rows(0)("csCode") & "|" & su.Rows(0)("csName") & "|" & su.Rows(0)("csuUser"))
        ' The kind user is not a pass user of itself, so it gets no row.
        Assert.Equal(0, CtrlSet.GetCashSortUserDT(, "S3", "skUser3").Rows.Count)
        ' delete before re-entering: "Y" also when nothing is left to delete
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.DeleteUserPassData("S3", "skUser3", , , cn, tr)))
        Assert.Equal("Y", InTran(Function(cn, tr) CtrlSet.DeleteUserPassData("S3", "skUser3", , , cn, tr)))
        ' After the deletes, no pass user is left.
        Assert.Equal(0, CtrlSet.GetSelectUserPassData("S3", "skUser3").Rows.Count)
    End Sub

End Class
