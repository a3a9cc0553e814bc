Imports System.Text.RegularExpressions

''' <summary>FrmCashReturn, reviewers' jobs: accounting approval (mod 2), unit approval (mod 5), line-by-line review, and the accounting-system vouchers (SentVisaDataToAccSys=1).</summary>
Public Class CashReturnReviewTests

    ''' <summary>Batch "R2"+n (csmNo n, kind 0) of R2製單 (whose batches need unit review) with lines n+1 (100) and n+2 (200); payment n+3 (300) stays outside.</summary>
    Private Shared Sub Batch(n As Integer)
        ' The three people share one department: the maker, the accountant and the unit reviewer.
        AddPerson("R2M", "R2製單", "R2D", "R2部") : AddPerson("R2A", "R2會計", "R2D", "R2部") : AddPerson("R2U", "R2單位", "R2D", "R2部")
        AddCustodian("0", "R2製單", "R2C", "R2R", "1")
        ' Year 115 is fixed here because the accounting tables carry it in their names. R2單位
        ' becomes R2製單's unit reviewer in kind 0, batch n's earlier rows are removed, and the main
        ' row starts with count and money 0.
        Sql("UPDATE cashSort SET csKind='0' WHERE csCode='R2C'; DELETE FROM cashKindUserPass WHERE cskUser='R2製單'; INSERT INTO cashKindUserPass (cskKind, cskUser, cupPassUser) VALUES ('0', 'R2製單', 'R2單位');" &
            "DELETE FROM cashMain1 WHERE csmYear=115 AND csmNo=@n; DELETE FROM cashDtl1 WHERE csmYear=115 AND csmNo=@n; DELETE FROM Visa2Tbl115 WHERE hfp_CsmNo=@n;" &
            "INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmBatchNo, csmCnt, csmMoney, csCode, crCode, csmCreateUser) VALUES (115, @n, '0', GETDATE(), GETDATE(), @b, 0, 0, 'R2C', 'R2R', 'R2製單')",
            "@n", n, "@b", "R2" & n)
        ' Payments n+1 to n+3 get money 100, 200 and 300. Only the first two become detail lines,
        ' with order flags 1 and 2 and their group set to the batch number.
        For i = 1 To 3
            AddPaymentLine(115, n + i, "R2W" & (n + i), "R2M", 100 * i)
            If i < 3 Then Sql("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acpPayYear, acpPayNo, csmOrderFlag) VALUES (115, @n, 115, @a, 1, 115, @a, @i); UPDATE actPay SET acpGroupNo=@b WHERE acmNo=@a",
                              "@n", n, "@a", n + i, "@i", i, "@b", "R2" & n)
        Next
    End Sub

    ''' <summary>Signs usr in, opens the menu and finds batch n by its number.</summary>
    Private Shared Function Open(usr As String, menu As String, n As Integer) As PageClient
        Dim c As New PageClient(usr)
        c.Get("FrmCashReturn.aspx?MenuID=" & menu)
        c.Fields("TBSearchSql") = "R2" & n
        c.Post(, "TBSearchSql")
        ' Checking the title stops the test right away if the search failed to select batch n.
        Assert.Equal(CStr(n), Regex.Match(c.Html, "id=""TBCsmBatchNo"" title=""(\d+)""").Groups(1).Value)
        Return c
    End Function

    ''' <summary>Ticks or unticks an approval box (AutoPostBack).</summary>
    Private Shared Sub Tick(c As PageClient, box As String, tick As Boolean, Optional passDate As String = "")
        ' A disabled box cannot be ticked in a browser, so it fails the test here.
        Assert.DoesNotMatch("id=""" & box & """[^>]*disabled", c.Html)
        c.Fields("TXTpassDate") = passDate
        ' An unticked box posts nothing, so its field is removed rather than emptied.
        If tick Then c.Fields(box) = "on" Else c.Fields.Remove(box)
        c.Post(, box)
    End Sub

    ''' <summary>Batch: pass flag, user, date, unit flag, user, date, money.</summary>
    Private Shared Function Head(n As Integer) As String
        ' Style 111 formats dates as yyyy/mm/dd, matching the Today field. Rows(0) needs the batch
        ' row to exist.
        Dim r = Rows("SELECT csmPassFlag, csmPassUser, CONVERT(varchar(10), csmPassDate, 111) AS d, csmUnitPassFlag, csmUnitPassUser, CONVERT(varchar(10), csmUnitPassDate, 111) AS ud, CAST(csmMoney AS int) AS m FROM cashMain1 WHERE csmYear=115 AND csmNo=@n", "@n", n).Rows(0)
        Return String.Join(",", r.ItemArray)
    End Function

    ''' <summary>Each line: pass, unit pass, return flag, reject cause, payment's group number; then the outside payment's group number.</summary>
    Private Shared Function Lines(n As Integer) As String
        Dim l As New List(Of String)
        ' The query starts from actPay so the outside payment n+3 also appears. Its detail columns
        ' come back empty through the LEFT JOIN, as in ",,,,".
        For Each r As DataRow In Rows("SELECT D.csmPassFlag, D.csmUnitPassFlag, D.csmReturnFlag, D.csmRejectCause, P.acpGroupNo FROM actPay P LEFT JOIN cashDtl1 D ON D.acmNo=P.acmNo AND D.csmNo=@n WHERE P.acmYear=115 AND P.acmNo>@n AND P.acmNo<=@n+3 ORDER BY P.acmNo", "@n", n).Rows
            l.Add(String.Join(",", r.ItemArray))
        Next
        Return String.Join("|", l)
    End Function

    ''' <summary>The accounting voucher lines of batch n: voucher, detail no., group no., money; then of voucher v: pass date, transfer no., money; then the voucher and detail numbers of payments n+1..n+3.</summary>
    Private Shared Function Acc(n As Integer, v As Integer) As String
        Dim l As New List(Of String)
        For Each q In {"SELECT hfp_VisaNo, hfp_DetailNo, hfp_AcpGroupNo, CAST(hfp_Money AS int) FROM Visa2Tbl115 WHERE hfp_CsmNo=@n ORDER BY hfp_DetailNo",
                       "SELECT CONVERT(varchar(10), hfv_PassDate, 111), hfv_ExchNo, CAST(hfv_Money AS int) FROM Visa1Tbl115 WHERE hfv_VisaNo=@v",
                       "SELECT FK_VisaNo, FK_DetailNo FROM actPayVisa WHERE acmYear=115 AND acmNo>@n AND acmNo<=@n+3 ORDER BY acmNo"}
            ' Each query gets both parameters. The rows of all three are joined in turn with "|".
            For Each r As DataRow In Rows(q, "@n", n, "@v", v).Rows
                l.Add(String.Join(",", r.ItemArray))
            Next
        Next
        Return String.Join("|", l)
    End Function

    ''' <summary>Sets SentVisaDataToAccSys in the site's Web.config and waits until the site has restarted (a signed-in session ends).</summary>
    Private Shared Sub SentVisa(v As String)
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs from the test binaries' folder until it reaches a folder holding
        ' src/Web.config.
        Do Until IO.File.Exists(IO.Path.Combine(d, "src", "Web.config"))
            d = IO.Path.GetDirectoryName(d.TrimEnd("/"c, "\"c))
        Loop
        Dim f As String = IO.Path.Combine(d, "src", "Web.config"), c As New PageClient("R2A")
        ' ${1} puts back the captured prefix. Writing $1 followed by v would make "$11" for v =
        ' "1", which reads as group 11.
        IO.File.WriteAllText(f, Regex.Replace(IO.File.ReadAllText(f), "(""SentVisaDataToAccSys"" value="")\d", "${1}" & v))
        ' The loop polls every 0.5 s, up to 120 times (60 s), until the signed-in client's page no
        ' longer shows TBCsmBatchNo. That marks the site's restart.
        For i = 1 To 120
            Threading.Thread.Sleep(500)
            If Not c.Get("FrmCashReturn.aspx?MenuID=CASH31").Contains("TBCsmBatchNo") Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' This is today as text, for comparing with the style-111 dates from the database. Inside this
    ''' class it hides the language's own Today.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("yyyy/MM/dd")

    <Fact>
    Public Sub AccountantApprovesAndWithdraws()
        Batch(11010)
        ' Without AutoPass the accountant waits for the unit.
        Assert.Matches("id=""CBAccPassFlag""[^>]*disabled", Open("R2A", "CASH31", 11010).Html)
        ' On CASH32 the box is open even though the unit has not passed.
        Dim c = Open("R2A", "CASH32", 11010)
        Tick(c, "CBAccPassFlag", True, "115/01/02")
        ' One tick by the accountant sets the unit flag, user and date too. The money becomes
        ' 100+200=300.
        Assert.Equal("1,R2會計,2026/01/02,1,R2會計,2026/01/02,300", Head(11010))
        Assert.Equal("1,1,1,,R211010|1,1,1,,R211010|,,,,", Lines(11010))
        ' Unticking ignores the invalid text date and stores today. The flags fall to 0, and the
        ' lines lose their batch group.
        Tick(c, "CBAccPassFlag", False, "99/99/99")
        Assert.Equal("0,R2會計," & Today & ",0,R2會計," & Today & ",300", Head(11010))
        Assert.Equal("0,0,0,,|0,0,0,,|,,,,", Lines(11010))
    End Sub

    <Fact>
    Public Sub UnitApprovesAndWithdraws()
        Batch(11020)
        Dim u = Open("R2U", "CASH41", 11020)
        Tick(u, "CBAccUnitPassFlag", True)
        ' The unit's pass sets only the unit fields. The money stays 0 until the accountant
        ' passes.
        Assert.Equal("0,,,1,R2單位," & Today & ",0", Head(11020))
        Assert.Equal("0,1,0,,R211020|0,1,0,,R211020|,,,,", Lines(11020))
        ' Now the accountant may pass without AutoPass, which locks the unit's box.
        Dim a = Open("R2A", "CASH31", 11020)
        Tick(a, "CBAccPassFlag", True)
        Assert.Equal("1,R2會計," & Today & ",1,R2單位," & Today & ",300", Head(11020))
        Assert.Equal("1,1,1,,R211020|1,1,1,,R211020|,,,,", Lines(11020))
        Assert.Matches("id=""CBAccUnitPassFlag""[^>]*disabled", Open("R2U", "CASH41", 11020).Html)
        ' The accountant withdraws first, which opens the unit's box again for its own withdrawal.
        Tick(a, "CBAccPassFlag", False)
        Tick(Open("R2U", "CASH41", 11020), "CBAccUnitPassFlag", False)
        Assert.Equal("0,R2會計," & Today & ",0,R2單位," & Today & ",300", Head(11020))
        Assert.Equal("0,0,0,,|0,0,0,,|,,,,", Lines(11020))
    End Sub

    <Fact>
    Public Sub ReviewsLineByLine()
        Batch(11030)
        Sql("DELETE FROM cashSort WHERE csCode='R2E'; INSERT INTO cashSort (csCode, csName, csKind) VALUES ('R2E', 'R2空', '0')")
        Dim c = Open("R2A", "CASH31", 11030)
        ' Filtering to the empty category R2E leaves no batch selected, so btnDetailPass asks the
        ' user to pick one.
        c.Fields("ddl_Sort") = "R2E"
        c.Post(, "ddl_Sort")
        c.Post("btnDetailPass")
        Assert.Equal("請點選一筆資料。", c.Messages().Single())
        c = Open("R2A", "CASH31", 11030)
        c.Post("btnDetailPass")
        ' The valid end date is kept so it can be restored after the refused save.
        Dim eDate As String = c.Fields("TBCsmEDate")
        ' Line 1 passes, line 2 is sent back with a reason; a refused save keeps the lines as they are.
        c.Fields("DataGrid2$ctl01$CBdgPassFlag") = "on"
        c.Fields("DataGrid2$ctl01$txt_RejectCause") = "R2x"
        c.Fields("DataGrid2$ctl02$txt_RejectCause") = "R2理由"
        c.Fields("TXTpassDate") = "115/02/03"
        c.Fields("TBCsmEDate") = ""
        c.Post("BtnSave")
        Assert.Equal("撥還結束日期不得為空白。", c.Messages().Single())
        c.Fields("TBCsmEDate") = eDate
        c.Post("BtnSave")
        Assert.Empty(c.Messages())
        Assert.Equal("1,R2會計,2026/02/03,0,,,100", Head(11030))
        Assert.Equal("1,,1,,R211030|0,,0,R2理由,|,,,,", Lines(11030))
    End Sub

    <Fact>
    Public Sub SyncsAccountingVouchersWhenSentVisaIsOn()
        Batch(11040)
        ' The batch's first line already carries voucher 11941, as does payment 11043 outside the batch.
        Sql("DELETE FROM Visa1Tbl115 WHERE hfv_VisaNo=11941; INSERT INTO Visa1Tbl115 (hfv_VisaNo, hfv_ExchNo) VALUES (11941, 'R2X');" &
            "UPDATE actPayVisa SET FK_VisaNo=11941 WHERE acmYear=115 AND acmNo IN (11041, 11043)")
        ' The Finally at the end sets the flag back to 0 even when an assertion fails.
        SentVisa("1")
        Try
            Dim c = Open("R2A", "CASH32", 11040)
            Tick(c, "CBAccPassFlag", True, "115/03/04")
            ' Each line gets a Visa2 row under voucher 11941, with detail numbers 1 and 2 and
            ' money 100 and 200. Visa1 gets the pass date and 300. Payment 11043, outside the
            ' batch, loses its voucher.
            Assert.Equal("11941,1,R211040,100|11941,2,R211040,200|2026/03/04,,300|11941,1|11941,2|,", Acc(11040, 11941))
            c.Post("btnDetailPass")
            c.Fields.Remove("DataGrid2$ctl02$CBdgPassFlag")
            c.Post("BtnSave")
            Assert.Equal("11941,1,R211040,100|2026/03/04,,100|11941,1|11941,2|,", Acc(11040, 11941))
            Tick(Open("R2A", "CASH32", 11040), "CBAccPassFlag", False)
            ' Withdrawing removes the Visa2 rows and Visa1's pass date, but Visa1's money stays at
            ' 100.
            Assert.Equal(",,100|11941,1|11941,2|,", Acc(11040, 11941))
            Tick(Open("R2U", "CASH41", 11040), "CBAccUnitPassFlag", True)
            ' With the table dropped, the pass is refused with the accounting-table alert. Finally
            ' recreates the table with the same columns.
            Sql("DROP TABLE Visa2Tbl115")
            Try
                c = Open("R2A", "CASH31", 11040)
                Tick(c, "CBAccPassFlag", True)
                Assert.Equal("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。", c.Messages().Single())
            Finally
                Sql("CREATE TABLE Visa2Tbl115 (hfp_VisaNo int NOT NULL, hfp_DetailNo int NOT NULL, hfp_CsmYear smallint NOT NULL, hfp_CsmNo int NOT NULL, hfp_AcpGroupNo varchar(20) NULL, hfp_Money money NOT NULL DEFAULT 0, PRIMARY KEY (hfp_VisaNo, hfp_DetailNo))")
            End Try
            ' The refused pass leaves the batch withdrawn while the unit's pass remains.
            Assert.Equal("0,R2會計," & Today & ",1,R2單位," & Today & ",300", Head(11040))
            Assert.Equal("0,1,0,,|0,1,0,,|,,,,", Lines(11040))
        Finally
            SentVisa("0")
        End Try
    End Sub

End Class
