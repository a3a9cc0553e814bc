Imports DB.Cash.DAT

' Rules of the cash lists (ActCashDT, ActCashVal, SearchAcmWordNum); each test keeps to its own year.
Public Class QueriesTests

    ' One payment line (voucher y/no, line 1, payment y/no) with its voucher number.
    Private Shared Sub PayLine(ByVal y As Integer, ByVal no As Integer, ByVal word As String, Optional ByVal user As String = "U1")
        Sql($"INSERT INTO actMain (acmYear,acmNo,acmWordNum,acmWorkUserNo) VALUES ({y},{no},'{word}','{user}')")
        Sql($"INSERT INTO actVoucher (acmYear,acmNo,acvNo,acvMoney) VALUES ({y},{no},1,{no * 10})")
        Sql($"INSERT INTO actPay (acmYear,acmNo,acpPayYear,acpPayNo) VALUES ({y},{no},{y},{no})")
        Sql($"INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acpPayYear,acpPayNo,acvPassMoney) VALUES ({y},{no},1,{y},{no},{no * 10})")
    End Sub

    ''' <summary>
    ''' tb picks a draw table (cashDtl) or a batch table (cashDtl1). csmNo is the holder, and acmNo
    ''' is both the line and its payment number.
    ''' </summary>
    Private Shared Sub Hold(ByVal tb As String, ByVal y As Integer, ByVal csmNo As Integer, ByVal acmNo As Integer)
        Sql($"INSERT INTO {tb} (csmYear,csmNo,acmYear,acmNo,acvNo,acpPayYear,acpPayNo) VALUES ({y},{csmNo},{y},{acmNo},1,{y},{acmNo})")
    End Sub

    Private Shared Function Nos(ByVal dt As DataTable, Optional ByVal col As String = "acmNo") As String
        ' Appending "" turns a NULL into empty text.
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(col) & ""))
    End Function

    <Fact>
    Public Sub Lines_CandidatesSkipHeldLines_OwnFirst()
        For i As Integer = 1 To 4 : PayLine(161, i, "W161-" & i, If(i = 4, "U161", "U1")) : Next
        Sql("INSERT INTO basUser (usrNo,usrName) VALUES ('U161','worker161')")
        Hold("cashDtl", 161, 1, 1) : Hold("cashDtl", 161, 2, 2)
        Sql("INSERT INTO cashMain1 (csmYear,csmNo,csmKind) VALUES (161,1,'0'),(161,2,'1')")
        Hold("cashDtl1", 161, 1, 3) : Hold("cashDtl1", 161, 2, 4)
        ' draws: lines held by any draw are no candidates; status 3 lists the draw's own line first
        Assert.Equal("3,4", Nos(ActCashDT.GetCashDtlDT(161, 1, "2", "1", "cashDtl")))
        Dim dt As DataTable = ActCashDT.GetCashDtlDT(161, 1, "3", "1", "cashDtl")
        Assert.Equal("1,3,4", Nos(dt))
        Assert.Equal("1,0,0", Nos(dt, "OrderFlag"))
        Assert.Equal("1", dt.Rows(1)("IsReturn") & "")
        ' batches: only lines in a batch of the same kind are taken
        Assert.Equal("1,2,4", Nos(ActCashDT.GetCashDtl1DT(161, 9, "2", parCsmKind:="0")))
        Assert.Equal("4", Nos(ActCashDT.GetCashDtl1DT(161, 9, "2", parUserName:="worker161", parUserFlag:="1", parCsmKind:="0")))
        Assert.Equal("4", Nos(ActCashDT.GetCashDtl1DT(161, 9, "2", parAcmWordNum:="W161-4", parCsmKind:="0")))
        Dim own As DataTable = ActCashDT.GetCashDtl1DT(161, 1, "3", parCsmKind:="0")
        Assert.Equal("3,1,2,4", Nos(own))
        ' a batch taken from draws: drawn lines not yet in a batch of the kind
        Assert.Equal("1,2", Nos(ActCashDT.GetCashDtlDT(161, 9, "2", parCsmKind:="0", parPhase:="1")))
    End Sub

    <Fact>
    Public Sub CashIn_StatusMonthAndCategory()
        ' Batch 1 is in category A and passed, batch 2 is in B and batch 3 has no category;
        ' batches 2 and 3 start in April.
        Sql("INSERT INTO cashMain1 (csmYear,csmNo,csmKind,csmBatchNo,csCode,csmSDate,csmPassFlag,csmPassDate) VALUES (162,1,'0','B1','A','2073-03-02','1','2073-03-09'),(162,2,'0','B2','B','2073-04-02',NULL,NULL),(162,3,'0','B3',NULL,'2073-04-03',NULL,NULL)")
        Sql("INSERT INTO cashOrderNo (cnYear,cnPhase,cnKind,csCode,cnNo) VALUES (162,'1','0','A',3)")
        ' Cash-in 3 points at batch 0/0, so no batch holds it, and it is placed in category A
        ' below.
        Sql("INSERT INTO cashIn (cinYear,cinNo,csmYear,csmNo,cinDate,cinMoney) VALUES (162,1,162,1,'2073-03-05',100),(162,2,162,3,'2073-04-05',50),(162,3,0,0,'2073-01-05',900)")
        Sql("UPDATE cashIn SET csCode='A' WHERE cinYear=162 AND cinNo=3")
        Assert.Equal("1", Nos(ActCashDT.GetCashInDT(162, , , , , "2", , , , , "3", "'A'"), "csmNo"))
        ' Emptying the eleventh argument widens the result to the entry with csmNo 0 and batch 3's
        ' cash-in.
        Assert.Equal("0,1,3", Nos(ActCashDT.GetCashInDT(162, , , , , "2", , , , , "", "'A'"), "csmNo"))
        Assert.Equal("2", Nos(ActCashDT.GetCashInDT(162, , , , , "1", , , , , "3", "'A','B'"), "csmNo"))
        Assert.Equal(0, ActCashDT.GetCashInDT(162, , , , , "1", , , , , "", "'A'").Rows.Count)
        ' Asking for batch 162/3 returns its single cash-in.
        Assert.Equal(1, ActCashDT.GetCashInDT(162, , , 162, 3, "2").Rows.Count)
        Dim dt As DataTable = ActCashDT.GetCashMain1DT(162, "0", parWhereTxt:=" AND ISNULL(C1.csmPassFlag,'0')='1' ")
        Assert.Equal("1", Nos(dt, "csmNo"))
        ' The pass date comes back as yyyy/mm/dd text.
        Assert.Equal("2073/03/09", dt.Rows(0)("csmPassDate") & "")
        ' Month 4 keeps the two batches whose start date falls in April.
        Assert.Equal("2,3", Nos(ActCashDT.GetCashMain1DT(162, "0", parCsmMonth:="4"), "csmNo"))
        Assert.Equal("3", Nos(ActCashDT.GetCashMain1DT(162, "0", parWhereTxt:=" AND csmBatchNo='B3' ", parCsCode:="'A'"), "csmNo"))
    End Sub

    <Fact>
    Public Sub Totals_ShowCashAndCashInVal()
        Sql("INSERT INTO cashIn (cinYear,cinNo,csmYear,csmNo,cinMoney,csCode,cinCreateUser) VALUES (163,1,0,0,1000,'C','u163'),(163,2,163,1,300,NULL,'u163'),(163,3,0,0,70,'D','u163')")
        Sql("INSERT INTO cashOrderNo (cnYear,cnPhase,cnKind,csCode,cnNo) VALUES (163,'2','0','C',2),(163,'0','0','C',1)")
        Sql("INSERT INTO cashMain (csmYear,csmNo,csmMoney,csCode,csmCreateUser) VALUES (163,1,500,NULL,'u163'),(163,2,200,'D','u163'),(163,3,40,'C','other')")
        ' For u163 and category C, the result is the opening entry 1000, paid 500 (draw 1 alone)
        ' and 300 of batch cash-in.
        Dim r As DataRow = ActCashDT.GetShowCashDT(163, "u163", "", "'C'").Rows(0)
        Assert.Equal({1000.0, 500.0, 300.0}, {CDbl(r("InitalCinMoney")), CDbl(r("TotalPay")), CDbl(r("TotalCinMoney"))})
        ' 1000 + 300: the C opening entry plus the batch cash-in; the D entry of 70 is left out.
        Assert.Equal(1300.0, CDbl(ActCashVal.GetCashInVal(163, , 2, , , , , "'C'").Rows(0)(0)))
        ' An unknown category still returns one row, holding 0.
        Assert.Equal(0.0, CDbl(ActCashVal.GetCashInVal(163, , 2, , , , , "'Z'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SearchWordNum_ByPhase()
        ' X164A is held by draw 7, and X164B by batch B164-8.
        PayLine(164, 1, "X164A") : PayLine(164, 2, "X164B")
        Sql("INSERT INTO cashMain (csmYear,csmNo) VALUES (164,7)")
        Sql("INSERT INTO cashMain1 (csmYear,csmNo,csmKind,csmBatchNo) VALUES (164,8,'0','B164-8')")
        Hold("cashDtl", 164, 7, 1) : Hold("cashDtl1", 164, 8, 2)
        ' Phase "0" searches draws. Phase "1" searches batches, where X164A is absent and the part
        ' 164B is enough to find X164B.
        Assert.Equal("7", Nos(SearchAcmWordNum.GetCashDT(164, "X164A", "0", "", "", ""), "csmNo"))
        Assert.Equal(0, SearchAcmWordNum.GetCashDT(164, "X164A", "1", "0", "", "").Rows.Count)
        Assert.Equal("B164-8", Nos(SearchAcmWordNum.GetCashDT(164, "164B", "1", "0", "", ""), "csmBatchNo"))
    End Sub

End Class
