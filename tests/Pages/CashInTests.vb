Imports System.Text.RegularExpressions

''' <summary>FrmCashIn (cash received back for return batches, opening allotment) and FrmShowCash (fund summary), through the pages.</summary>
Public Class CashInTests
    ''' <summary>
    ''' Year numbers follow the same year-minus-1911 scheme that WDateToCDate produces, for example
    ''' 2024 - 1911 = 113.
    ''' </summary>
    Private Shared ReadOnly Y As Integer = Now.Year - 1911
    ''' <summary>
    ''' This is the month after the current one and wraps at year end (12 Mod 12 + 1 = 1).
    ''' Everything is seeded today, so this month filter shows none of it.
    ''' </summary>
    Private Shared ReadOnly NextMonth As String = (Now.Month Mod 12 + 1).ToString()

    ''' <summary>User usr (name usr撥入) keeping the categories cs of kind 0, with their old cash-ins, batches and draws removed.</summary>
    Private Shared Sub Setup(usr As String, ParamArray cs() As String)
        AddPerson(usr, usr & "撥入", "IU", "撥入單位")
        For Each c In cs
            AddCustodian("0", usr & "撥入", c, "IR" & c)
            ' Cash-ins are deleted first because their subqueries read the order numbers and
            ' batches that the later statements remove; the category is also put back to kind 0.
            Sql("DELETE FROM cashIn WHERE cinNo IN (SELECT cnNo FROM cashOrderNo WHERE cnPhase='2' AND csCode=@c) OR csmNo IN (SELECT csmNo FROM cashMain1 WHERE csCode=@c);" &
                "UPDATE cashSort SET csKind='0' WHERE csCode=@c; DELETE FROM cashOrderNo WHERE csCode=@c; DELETE FROM cashMain1 WHERE csCode=@c; DELETE FROM cashMain WHERE csCode=@c", "@c", c)
        Next
    End Sub

    ''' <summary>A return batch (batch number "I" and its csmNo) or, with draw, a draw of category cs; returns its csmNo.</summary>
    Private Shared Function Batch(usr As String, cs As String, money As Integer, Optional draw As Boolean = False) As Integer
        ' Draws go to cashMain and return batches to cashMain1, and each gets the next number
        ' within year Y from GetDbTableYearInc.
        Dim tb As String = If(draw, "cashMain", "cashMain1"), n As Integer = ToolsFun.MsDbFun.GetDbTableYearInc(tb, "csmYear", Y, "csmNo", 1)
        Sql("INSERT INTO " & tb & " (csmYear,csmNo,csmKind,csmSDate,csmMoney,csCode,csmCreateUser) VALUES (@y,@n,'0',@d,@m,@c,@u)", "@y", Y, "@n", n, "@d", Today, "@m", money, "@c", cs, "@u", usr & "撥入")
        ' Only return batches get batch number "I" plus their csmNo and a csmADate; the Has helper
        ' looks for that batch number.
        If Not draw Then Sql("UPDATE cashMain1 SET csmBatchNo=@b, csmADate=@d WHERE csmYear=@y AND csmNo=@n", "@b", "I" & n, "@d", Today, "@y", Y, "@n", n)
        Return n
    End Function

    ''' <summary>A cash-in (csmNo 0 = opening allotment) of category cs, as the page writes it.</summary>
    Private Shared Sub Cin(usr As String, cs As String, csmNo As Integer, money As Integer, d As Date)
        Dim n As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("cashIn", "cinYear", Y, "cinNo", 1)
        ' The cash-in and its phase-2 order-number row share the number n and the category code,
        ' which CinRows joins on; an opening allotment (csmNo 0) also gets csmYear 0.
        Sql("INSERT INTO cashIn (cinYear,cinNo,csmYear,csmNo,cinDate,cinMoney,cinCreateUser) VALUES (@y,@n,@sy,@s,@d,@m,@u);" &
            "INSERT INTO cashOrderNo (cnYear,cnPhase,cnKind,csCode,cnNo,cnOrderNo) VALUES (@y,'2','0',@c,@n,1)",
            "@y", Y, "@n", n, "@sy", If(csmNo = 0, 0, Y), "@s", csmNo, "@d", d, "@m", money, "@u", usr & "撥入", "@c", cs)
    End Sub

    Private Shared Function Open(usr As String) As PageClient
        Dim p As New PageClient(usr)
        p.Get("FrmCashIn.aspx?MenuID=CASH01")
        Return p
    End Function

    Private Shared Sub Pick(p As PageClient, name As String, v As String)
        ' The field's own name is posted as the event target, as an auto-postback control would
        ' do.
        p.Fields(name) = v : p.Post(, name)
    End Sub

    Private Shared Function Has(p As PageClient, csmNo As Integer) As Boolean
        ' The closing "<" keeps batch I1 from matching inside I12.
        Return p.Html.Contains(">I" & csmNo & "<")
    End Function

    Private Shared Function Enabled(p As PageClient, id As String) As Boolean
        ' The control counts as enabled unless the word disabled follows its name inside the same
        ' tag.
        Return Not Regex.IsMatch(p.Html, "name=""" & id & """[^>]*disabled")
    End Function

    ''' <summary>The batch's cash-ins that have their order-number row of the category: cinMoney, cinMemo.</summary>
    Private Shared Function CinRows(cs As String, csmNo As Integer) As DataRowCollection
        Return Rows("SELECT I.cinMoney, I.cinMemo FROM cashIn I JOIN cashOrderNo O ON O.cnYear=I.cinYear AND O.cnPhase='2' AND O.cnNo=I.cinNo AND O.csCode=@c WHERE I.cinYear=@y AND I.csmNo=@n",
                    "@c", cs, "@y", Y, "@n", csmNo).Rows
    End Function

    <Fact> Public Sub BrowseFiltersPagesAndSelects()
        ' Twelve I1 batches of 100 to 1200 and one I2 batch; only b(1) gets a cash-in, of 150.
        Setup("IA", "I1", "I2")
        Dim b As New List(Of Integer)
        For i = 1 To 12 : b.Add(Batch("IA", "I1", 100 * i)) : Next
        Dim other As Integer = Batch("IA", "I2", 700)
        Cin("IA", "I1", b(1), 150, Today)
        Dim p = Open("IA")
        ' On this page the empty "all categories" choice comes last.
        Assert.Equal({"I1", "I2", ""}, p.Options("ddl_Sort"))
        ' The default view lists batches without a cash-in in the first category, so b(1), which
        ' has one, and the I2 batch are both left out.
        Assert.True(Has(p, b(0)) And Not Has(p, b(1)) And Not Has(p, other))
        ' Rows start at ctl02, so ctl03 is the second row shown; b(1) is hidden, which makes that
        ' row b(2).
        p.Post(, "DataGrid1$ctl03$ctl00")
        Assert.Equal(b(2).ToString(), p.Fields("TBCsmNo"))
        Pick(p, "DDLSortStatus", "2")
        Assert.True(Has(p, b(1)) And Not Has(p, b(0)))
        Assert.Equal("150", p.Fields("TBCinMoney"))
        ' The batches are dated today, so next month's view drops b(1).
        Pick(p, "DDLSortMonth", NextMonth)
        Assert.False(Has(p, b(1)))
        ' Without a cash-in and in all categories there are twelve batches: b(0), b(2) to b(11)
        ' and the I2 batch. Ten fit on a page, which pushes b(11) to the second one.
        Pick(p, "DDLSortStatus", "1") : Pick(p, "ddl_Sort", "")
        Assert.True(Has(p, b(0)) And Not Has(p, b(11)))
        ' The regex picks the postback target of the pager's ">" link.
        p.Post(, Regex.Match(p.Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">&gt;").Groups(1).Value)
        Assert.True(Has(p, b(11)) And Has(p, other) And Not Has(p, b(0)))
        Pick(p, "ddl_Sort", "I2")
        Assert.True(Has(p, other) And Not Has(p, b(11)))
    End Sub

    <Fact> Public Sub QuickFindByBatchNumber()
        Setup("IB", "I3")
        Dim a As Integer = Batch("IB", "I3", 300), b As Integer = Batch("IB", "I3", 400)
        ' b's cash-in falls in January, so finding b must move the month filter to 1.
        Cin("IB", "I3", b, 400, New Date(Now.Year, 1, 15))
        Dim c As Integer = Batch("IB", "I3", 500)
        Cin("IB", "I3", c, 500, Today) : Cin("IB", "I3", 0, 900, Today)    ' an opening allotment (no batch) in the same month
        Dim p = Open("IB")
        Pick(p, "TBSearchSql", "I" & c)
        ' Finding c picks its batch cash-in of 500, not the 900 opening allotment in the same
        ' month.
        Assert.Equal({Now.Month.ToString(), "2", c.ToString(), "500"}, {p.Fields("DDLSortMonth"), p.Fields("DDLSortStatus"), p.Fields("TBCsmNo"), p.Fields("TBCinMoney")})
        Pick(p, "TBSearchSql", "I" & b)
        Assert.Equal({"1", "2", b.ToString(), "400"}, {p.Fields("DDLSortMonth"), p.Fields("DDLSortStatus"), p.Fields("TBCsmNo"), p.Fields("TBCinMoney")})
        Pick(p, "TBSearchSql", "I" & a)
        Assert.Equal({Now.Month.ToString(), "1", a.ToString()}, {p.Fields("DDLSortMonth"), p.Fields("DDLSortStatus"), p.Fields("TBCsmNo")})
        ' No batch carries the number I0, so the search shows no message and leaves a selected.
        Pick(p, "TBSearchSql", "I0")
        Assert.Empty(p.Messages())
        Assert.Equal(a.ToString(), p.Fields("TBCsmNo"))
    End Sub

    <Fact> Public Sub OpeningAllotmentOncePerCategory()
        Setup("IC", "I4")
        Dim p = Open("IC")
        Assert.True(Enabled(p, "BtnAddInital"))
        p.Post("BtnAddInital")
        ' Starting an opening allotment sets csmNo to 0 and fills in a default memo.
        Assert.Equal({"0", "期初撥入"}, {p.Fields("TBCsmNo"), p.Fields("TBMemo")})
        ' The thousands separator in the amount is accepted, but month 13 makes the save fail with
        ' the date-format message.
        p.Fields("TBCinMoney") = "20,000" : p.Fields("TBCinDate") = "98/13/45" : p.Post("BtnSave")
        Assert.Equal({"請示日期日期格式錯誤。"}, p.Messages())
        p.Fields("TBCinDate") = Y & "/01/02" : p.Post("BtnSave")
        Dim r = CinRows("I4", 0)
        Assert.Equal(1, r.Count)
        Assert.Equal(20000D, CDec(r(0)("cinMoney")))
        ' After one opening allotment exists for the category, the button stays disabled.
        Assert.False(Enabled(p, "BtnAddInital"))
    End Sub

    <Fact> Public Sub RecordCashInForBatch()
        Setup("ID", "I6")
        Dim a As Integer = Batch("ID", "I6", 3000), b As Integer = Batch("ID", "I6", 5000)
        Dim p = Open("ID")
        ' an opening allotment begun and cancelled must not switch the amount checks off
        p.Post("BtnAddInital") : p.Post("BtnCancel")
        ' a is the first row and b the second; BtnAdd prefills the amount with b's 5,000.
        p.Post(, "DataGrid1$ctl03$ctl00") : p.Post("BtnAdd")
        Assert.Equal("5,000", p.Fields("TBCinMoney"))
        p.Fields("TBCinMoney") = "6,000" : p.Post("BtnSave")
        ' An amount above the batch's returned amount is refused, and the message quotes both
        ' figures.
        Assert.Equal({"撥入金額$6,000 不得大於撥還金額$5,000。"}, p.Messages())
        p.Fields("TBCinMoney") = "4,800" : p.Post("BtnSave")
        ' After the save the view switches to batches with a cash-in and keeps the saved row
        ' selected.
        Assert.Equal({"2", "4,800"}, {p.Fields("DDLSortStatus"), p.Fields("TBCinMoney")})
        Assert.Equal(4800D, CDec(CinRows("I6", b)(0)("cinMoney")))
        ' two windows on batch a: the second save is refused
        Dim w1 = Open("ID"), w2 = Open("ID")
        ' w2 saves first, so w1's later save of the same batch is refused and only one cash-in row
        ' remains.
        w1.Post("BtnAdd") : w2.Post("BtnAdd") : w2.Post("BtnSave") : w1.Post("BtnSave")
        Assert.Equal({"該撥還批號已撥入，無法再新增撥入。"}, w1.Messages())
        Assert.Equal(1, CinRows("I6", a).Count)
    End Sub

    <Fact> Public Sub EditCashIn()
        Setup("IE", "I7")
        Dim a As Integer = Batch("IE", "I7", 3000)
        Cin("IE", "I7", a, 3000, Today)
        Dim p = Open("IE")
        Pick(p, "DDLSortStatus", "2")
        p.Post("BtnEdit")
        p.Fields("TBCinMoney") = "2,500" : p.Fields("TBMemo") = "改" : p.Post("BtnSave")
        Dim r = CinRows("I7", a)
        Assert.Equal({"2500", "改"}, {CInt(r(0)("cinMoney")).ToString(), r(0)("cinMemo")})
        ' Next month shows no rows, so nothing is selected and editing asks the user to pick a
        ' record.
        Pick(p, "DDLSortMonth", NextMonth) : p.Post("BtnEdit")
        Assert.Equal({"請點選一筆資料。"}, p.Messages())
    End Sub

    <Fact> Public Sub DeleteCashIn()
        Setup("IF", "I8")
        Dim a As Integer = Batch("IF", "I8", 3000)
        Cin("IF", "I8", a, 3000, Today)
        Dim p = Open("IF")
        Pick(p, "DDLSortStatus", "2")
        p.Post("BtnDelete")
        ' Deleting removes both the cash-in and its order-number row.
        Assert.Equal(0, Rows("SELECT 1 FROM cashIn WHERE cinYear=@y AND csmNo=@n UNION ALL SELECT 1 FROM cashOrderNo WHERE csCode='I8'", "@y", Y, "@n", a).Rows.Count)
        p.Post("BtnDelete")
        Assert.Equal({"無資料可刪除"}, p.Messages())
    End Sub

    <Fact> Public Sub ShowCashSummary()
        Setup("IG", "I9", "I0")
        ' Opening allotments of 10,000 and 5,000; a batch of 800 with a cash-in of 800; draws of
        ' 1,200 and 300.
        Cin("IG", "I9", 0, 10000, Today) : Cin("IG", "I0", 0, 5000, Today)
        Cin("IG", "I9", Batch("IG", "I9", 800), 800, Today)
        Batch("IG", "I9", 1200, True) : Batch("IG", "I0", 300, True)
        Dim p As New PageClient("IG")
        p.Get("FrmCashReceive.aspx?MenuID=CASH11")
        ' FrmShowCash is reached through the link on the draw page.
        p.Get(Regex.Match(p.Html, "href=""(FrmShowCash[^""]*)""").Groups(1).Value)
        Dim lb = Function() From id In {"LBInital", "LBPayTotal", "LBInTotal", "LBUnInTotal", "LBMoneyLeft"} Select Regex.Match(p.Html, "id=""" & id & """>([^<]*)<").Groups(1).Value
        ' 10,000 + 5,000 = 15,000 opening; the draws give 1,200 + 300 = 1,500; 800 came in; 1,500
        ' - 800 = 700 is still out; 15,000 - 1,500 + 800 = 14,300 is left.
        Assert.Equal({"15,000", "1,500", "800", "700", "14,300"}, lb())
        Pick(p, "ddl_Sort", "I9")
        ' For I9 alone: 10,000 opening, 1,200 drawn, 800 in, 1,200 - 800 = 400 out and 10,000 -
        ' 1,200 + 800 = 9,600 left.
        Assert.Equal({"10,000", "1,200", "800", "400", "9,600"}, lb())
    End Sub

End Class
