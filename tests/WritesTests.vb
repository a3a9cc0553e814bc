Imports ToolsFun
Imports DB.Cash.DAT

''' <summary>Cash writes: batches, lines, totals, approvals, batch numbers and the accounting vouchers.</summary>
Public Class WritesTests

    ''' <summary>
    ''' Returns the first column of the first row as a string; appending an empty string turns a
    ''' NULL or absent value into "", which the asserts on cleared group numbers and pass dates rely
    ''' on.
    ''' </summary>
    Private Shared Function V(sql As String) As String
        Return LibSql.Scalar(sql, Nothing, Nothing, Nothing) & ""
    End Function

    ''' <summary>Columns of batch n (cashMain1, year 113) joined with "|".</summary>
    Private Shared Function M(n As Integer, cols As String) As String
        ' Rows(0) throws when the batch row is missing. The values join in the order given in
        ' cols, so an expected string such as "1|carl|0|memo2" must list columns in that same
        ' order.
        Return String.Join("|", LibSql.GetDT("SELECT " & cols & " FROM cashMain1 WHERE csmYear=113 AND csmNo=" & n).Rows(0).ItemArray)
    End Function

    ''' <summary>Clears batch n of year 113 and puts payment lines a and b (pay 113/1) with their money.</summary>
    Private Shared Sub Setup(n As Integer, a As Integer, ma As Integer, b As Integer, mb As Integer)
        ' Empties batch n of year 113 from the four cash tables, so each test can run again on the
        ' same numbers.
        For Each t As String In {"cashMain", "cashDtl", "cashMain1", "cashDtl1"}
            Sql("DELETE FROM " & t & " WHERE csmYear=113 AND csmNo=" & n)
        Next
        ' Voucher lines of the batch are keyed by batch number, so they are cleared here as well.
        Sql("DELETE FROM Visa2Tbl113 WHERE hfp_CsmNo=" & n)
        ' Payment lines a and b both point to pay 113/1. Each one's pass row is deleted before its
        ' pay row and inserted after it.
        For Each k As Integer In {a, b}
            Sql("DELETE FROM actPayVisa WHERE acmYear=113 AND acmNo=" & k)
            Sql("DELETE FROM actPay WHERE acmYear=113 AND acmNo=" & k)
            Sql("INSERT INTO actPay (acmYear,acmNo,acpPayYear,acpPayNo) VALUES (113," & k & ",113,1)")
            ' acvPassMoney takes ma for line a and mb for line b. For example, Setup(7201, 7201,
            ' 40, 7202, 60) gives 40 and 60.
            Sql("INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acpPayYear,acpPayNo,acvPassMoney) VALUES (113," & k & ",1,113,1," & If(k = a, ma, mb) & ")")
        Next
    End Sub

    ''' <summary>Return batch n (year y, number "B"+n) with line a passed and line b not.</summary>
    Private Shared Sub Batch(n As Integer, a As Integer, b As Integer, Optional y As Integer = 113)
        ' Year 113 gets batch number "B"+n. Any other year gets "0980001", the first number
        ' expected for year 98 in NextBatchNumberAndItsCheck.
        Assert.Equal("Y", BaseCash.InsertCashMain1Data(y, n, "0", "113/05/01", "113/05/31", If(y = 113, "B" & n, "0980001"), "memo", 2, 0, , , 0, True, "amy"))
        ' Other years get a batch row only, with no lines, as Batch(1, 0, 0, 98) needs.
        If y <> 113 Then Return
        ' Line a carries "1" in the trailing flag slots and 1 in the fourteenth argument. Line b
        ' omits the flags and passes 2 there.
        BaseCash.InsertCashDtl1Data(113, n, 113, a, 1, 0, 0, 0, 0, 113, 1, 0, 0, 1, , , , "1", , "", , "1")
        BaseCash.InsertCashDtl1Data(113, n, 113, b, 1, 0, 0, 0, 0, 113, 1, 0, 0, 2)
    End Sub

    <Fact>
    Public Sub BatchInsertedEditedDeletedWithLinesAndGroupNumbers()
        Setup(7101, 7101, 100, 7102, 250)
        Batch(7101, 7101, 7102)
        ' The start date "113/05/01" is stored as 1 May 2024: year 113 plus 1911.
        Assert.Equal(#5/1/2024#, CDate(M(7101, "csmSDate")))
        Assert.Equal("Y", BaseCash.UpdateActPayGroupNoData(113, 7101, 113, 1, "B7101", Nothing, Nothing, Nothing, Nothing))
        ' Accounting review values go in slots 18-21, unit review values in 25-28.
        BaseCash.EditCashMain1Data(113, 7101, "0", "113/05/02", "113/05/31", "B7101", "memo2", 2, 100, , , , , , , "bob", , "1", "2024/05/03", Now, "carl", , , , , , , , "2")
        ' The first edit sets the accounting approval (flag 1, user carl) and leaves the unit flag
        ' at 0.
        Assert.Equal("1|carl|0|memo2", M(7101, "csmPassFlag,csmPassUser,csmUnitPassFlag,csmMemo"))
        ' The second edit fills the unit review slots. The unit flag becomes 1 with user dora, and
        ' the accounting flag stays 1.
        BaseCash.EditCashMain1Data(113, 7101, "0", "113/05/02", "113/05/31", "B7101", "memo2", 2, 100, , , , , , False, "bob", , , , , , , , , "1", "2024/05/04", Now, "dora", "4")
        Assert.Equal("1|dora|1", M(7101, "csmUnitPassFlag,csmUnitPassUser,csmPassFlag"))
        ' A group number is cleared only where it still holds the old one.
        BaseCash.UpdateActPayGroupNoData(113, 7101, 113, 1, "", "OTHER", Nothing, Nothing, Nothing)
        ' "OTHER" does not match the stored "B7101", so the clear is skipped.
        Assert.Equal("B7101", V("SELECT acpGroupNo FROM actPay WHERE acmYear=113 AND acmNo=7101"))
        BaseCash.UpdateActPayGroupNoData(113, 7101, 113, 1, "", "B7101", Nothing, Nothing, Nothing)
        Assert.Equal("", V("SELECT acpGroupNo FROM actPay WHERE acmYear=113 AND acmNo=7101"))
        BaseCash.DeleteCashMain1Data(113, 7101)
        BaseCash.DeleteCashDtl1Data(113, 7101)
        ' Both deletes are needed: one removes the batch row, the other removes its lines.
        Assert.Equal("0|0", V("SELECT COUNT(*) FROM cashMain1 WHERE csmYear=113 AND csmNo=7101") & "|" & V("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=113 AND csmNo=7101"))
    End Sub

    <Fact>
    Public Sub TotalsRecomputedWhenALineChanges()
        Setup(7201, 7201, 40, 7202, 60)
        ' This batch goes into cashMain and cashDtl rather than the cashMain1 tables used by
        ' Batch.
        Assert.Equal("Y", BaseCash.InsertCashMainData(113, 7201, "113/05/01", "113/05/01", "m", "0", 0, , , , True, "amy", , , , Nothing, Nothing))
        BaseCash.InsertCashDtlData(113, 7201, 113, 7201, 1, 0, 0, 0, 0, 113, 1, 0, Nothing, , , 0)
        BaseCash.InsertCashDtlData(113, 7201, 113, 7202, 1, 0, 0, 0, 0, 113, 1, 0, Nothing, , , 0)
        Dim dt As DataTable = DiffUpdate.UpdateCashCntMoneyDT(113, 7201, "")
        ' Two lines, 40 + 60 = 100. Val makes the comparison independent of how the total is
        ' formatted.
        Assert.Equal("2|100", dt.Rows(0)("CNT") & "|" & Val(dt.Rows(0)("totalMoney")))
        ' A payment line that is gone drops out of the draw while it is edited.
        Sql("DELETE FROM actPayVisa WHERE acmYear=113 AND acmNo=7202")
        Assert.Equal(0, BIZ.Cash.DAT.CachChange.CheckDiffrenceData("0", 113, 7201, "", "add"))
        Assert.Equal(1, BIZ.Cash.DAT.CachChange.CheckDiffrenceData("0", 113, 7201))
        dt = DiffUpdate.UpdateCashCntMoneyDT(113, 7201, "", Nothing, Nothing, Nothing)
        Assert.Equal("1|40", dt.Rows(0)("CNT") & "|" & Val(dt.Rows(0)("totalMoney")))
    End Sub

    <Fact>
    Public Sub PassAndUnitPassFlagsSetAndWithdrawn()
        Setup(7301, 7301, 80, 7302, 20)
        Batch(7301, 7301, 7302)
        ' AutoPass: the unit approval follows the accounting one, both ways.
        BaseFun.UpdateAccPassFlag(113, 7301, "1", "113/06/01", "acc", "", Nothing, Nothing, Nothing, "1", "0")
        Assert.Equal("1|1|acc", M(7301, "csmPassFlag,csmUnitPassFlag,csmPassUser"))
        ' "113/06/01" becomes 1 June 2024.
        Assert.Equal(#6/1/2024#, CDate(M(7301, "csmPassDate")))
        ' Withdrawing the approval clears both flags.
        BaseFun.UpdateAccPassFlag(113, 7301, "0", "113/06/01", "acc", "", Nothing, Nothing, Nothing, "1", "1")
        Assert.Equal("0|0", M(7301, "csmPassFlag,csmUnitPassFlag"))
        BaseFun.UpdateAccUnitPassFlag(113, 7301, "1", Today, "unit", "", Nothing, Nothing, Nothing)
        Assert.Equal("1|unit", M(7301, "csmUnitPassFlag,csmUnitPassUser"))
        ' Line b passed, line a withdrawn: totals and passed totals.
        Cash1.GetUpdateData("1", "0", "1", "0", 113, 7301, 113, 7302, 1, 0, 0, 0, 0, 113, 1, 0, "", Nothing, Nothing, Nothing, Nothing)
        Cash1.GetUpdateData("0", "0", "0", "0", 113, 7301, 113, 7301, 1, 0, 0, 0, 0, 113, 1, 0, "", Nothing, Nothing, Nothing, Nothing)
        DiffUpdate.UpdateCashMainDT(113, 7301, "1", Nothing, Nothing, Nothing, 100)
        ' Two lines; only 7302 is passed, so the passed count is 1 and the passed money is its 20.
        Assert.Equal("2|1|20", M(7301, "csmCnt,csmPassCnt") & "|" & Val(M(7301, "csmPassMoney")))
        ' Review list: "0" in slot 4 leaves the unit flag; reasons go to the lines.
        BaseFun.UpdateVerifyAccPassFlag(113, 7301, "1", "0", "v", "2024/06/02", , , , , , , , , , "0")
        ' The unit flag keeps the 1 set by UpdateAccUnitPassFlag above.
        Assert.Equal("1|1", M(7301, "csmPassFlag,csmUnitPassFlag"))
        BaseFun.UpdateVerifyAccUnitPassFlag(113, 7301, "0", "v", "2024/06/02", , , , , , "1")
        Assert.Equal("0", M(7301, "csmUnitPassFlag"))
        BaseFun.UpdateVerifyAccPassFlag_Dtl1(113, 7301, "0", "0", , "why", , , , , , "1")
        BaseFun.UpdateVerifyAccUnitPassFlag_Dtl1(113, 7301, "1", , "1", , , , "0")
        ' The MIN and MAX of the reject cause are both "why", so every line got the reason. A MIN
        ' unit flag of 1 means every line has it set.
        Assert.Equal("0|0|why|why|1", String.Join("|", LibSql.GetDT("SELECT MAX(csmPassFlag),MAX(csmReturnFlag),MIN(csmRejectCause),MAX(csmRejectCause),MIN(csmUnitPassFlag) FROM cashDtl1 WHERE csmYear=113 AND csmNo=7301").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub NextBatchNumberAndItsCheck()
        ' Removing every year-98 batch makes the sequence start again at 0001.
        Sql("DELETE FROM cashMain1 WHERE csmYear=98")
        Dim chk As Boolean = False
        ' The expected values read as year "098" followed by a running number. The check flag
        ' comes back through chk.
        Assert.Equal("0980001", GetNewCsmBatchNo(98, chk, Nothing, Nothing))
        Assert.True(chk)
        Batch(1, 0, 0, 98)
        Assert.Equal("0980002", GetNewCsmBatchNo(98, chk, Nothing, Nothing))
        ' The number belongs to batch 1 itself, so it passes. For batch 2 the last Boolean chooses
        ' between returning False and throwing.
        Assert.True(ChkCsmBatchNo("0980001", 98, 1, True, chk, Nothing, Nothing))
        Assert.False(ChkCsmBatchNo("0980001", 98, 2, False, chk, Nothing, Nothing))
        Assert.Throws(Of Exception)(Sub() ChkCsmBatchNo("0980001", 98, 2, True, chk, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub VoucherRecordsWrittenAndClearedAndMissingYearGives208()
        Setup(7501, 7501, 70, 7502, 30)
        Batch(7501, 7501, 7502)
        ' The last two arguments are "0", so only the accounting flag is set before the voucher is
        ' written.
        BaseFun.UpdateAccPassFlag(113, 7501, "1", "113/06/05", "acc", "", Nothing, Nothing, Nothing, "0", "0")
        Dim no As Integer = 0, no2 As Integer = 0
        ' The voucher number comes back through no.
        DB.ActToOldAcc.BIZ.PayVisaToAccData.ChkAccExchNo(113, 0, 0, 0, 0, 0, 0, 0, 0, 0, 7501, Nothing, "0", Nothing, Nothing, Nothing, no)
        Assert.True(no > 0)
        ' Only the passed line is a voucher line; its payment line and the batch carry the number.
        Dim W As String = " FROM Visa2Tbl113 WHERE hfp_CsmYear=113 AND hfp_CsmNo=7501"
        Assert.Equal("1|B7501", V("SELECT COUNT(*)" & W) & "|" & V("SELECT MAX(hfp_AcpGroupNo)" & W))
        ' The voucher holds line a's 70 and the pass date 113/06/05, which is 5 June 2024.
        Assert.Equal("70|" & #6/5/2024#, Val(V("SELECT hfv_Money FROM Visa1Tbl113 WHERE hfv_VisaNo=" & no)) & "|" & CDate(V("SELECT hfv_PassDate FROM Visa1Tbl113 WHERE hfv_VisaNo=" & no)))
        Assert.Equal(no & "||" & no, V("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear=113 AND acmNo=7501") & "|" & V("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear=113 AND acmNo=7502") & "|" & M(7501, "csmVisaNo"))
        ' Written again, the voucher keeps its number and lines.
        DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(113, 0, 0, 0, 0, 0, 0, 0, 0, 0, 7501, Nothing, "0", Nothing, Nothing, Nothing, no2)
        ' Writing again returns the same number and still one line.
        Assert.Equal(no & "|1", no2 & "|" & V("SELECT COUNT(*)" & W))
        DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(113, 0, 0, 0, 0, 0, "7501", Nothing, Nothing, Nothing)
        ' Deleting removes the voucher lines and clears the voucher's pass date.
        Assert.Equal("0|", V("SELECT COUNT(*)" & W) & "|" & V("SELECT hfv_PassDate FROM Visa1Tbl113 WHERE hfv_VisaNo=" & no))
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(99, 0, 0, 0, 0, 0, 7501, Nothing, Nothing, Nothing))
        ' Voucher tables are named by year, as Visa2Tbl113 shows. Year 99 has none, and SQL Server
        ' reports error 208, invalid object name.
        Assert.Equal(208, ex.Number)
    End Sub

End Class
