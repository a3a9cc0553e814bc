Imports System.Text.RegularExpressions

''' <summary>FrmCashReceive (draws), its barcode popup FrmScanBarCode and its search popup FrmSearchMore, through the pages.</summary>
Public Class CashReceiveTests
    Private Shared ReadOnly Y As Integer = Now.Year - 1911
    ''' <summary>
    ''' The draw page under the CASH11 menu; CASH12 is used for kind 1 below.
    ''' </summary>
    Private Const Pg As String = "FrmCashReceive.aspx?MenuID=CASH11"

    ''' <summary>Signs in user u (name 領用u) keeping categories cs (roster of the same code) of kind k, without draws, and fresh payment lines D&lt;no&gt; worth (no Mod 100)*10.</summary>
    Private Shared Function Open(u As String, k As String, cs As String(), ParamArray nos As Integer()) As PageClient
        ' m is a subquery that picks this user's draws in year Y; the three deletes below share
        ' it.
        Dim n As String = "領用" & u, m As String = " IN (SELECT csmNo FROM cashMain WHERE csmYear=@y AND csmCreateUser=@u)"
        AddPerson(u, n, "DU", "領用科")
        ' Order-number rows and lines go before cashMain, because the subquery in m reads
        ' cashMain.
        Sql("DELETE FROM cashOrderNo WHERE cnYear=@y AND cnPhase='0' AND cnNo" & m & ";DELETE FROM cashDtl WHERE csmYear=@y AND csmNo" & m & ";DELETE FROM cashMain WHERE csmCreateUser=@u", "@y", Y, "@u", n)
        For Each c In cs ' a category of this kind only, so kind-less category lists elsewhere stay as they were
            ' Each category gets a roster with the same code, and its kind is set to k.
            AddCustodian(k, n, c, c) : Sql("UPDATE cashSort SET csKind=@k WHERE csCode=@c", "@k", k, "@c", c)
        Next
        For Each no In nos
            ' The amount is the last two digits times ten: 9101 gives 10 and 9302 gives 20.
            AddPaymentLine(Y, no, "D" & no, u, (no Mod 100) * 10)
            ' Any draw or reimbursement line that still points at the payment is removed, so it
            ' can be drawn again.
            Sql("DELETE FROM cashDtl WHERE acmYear=@y AND acmNo=@n;DELETE FROM cashDtl1 WHERE acmYear=@y AND acmNo=@n", "@y", Y, "@n", no)
        Next
        ' The client is only signed in; callers load a page themselves.
        Return New PageClient(u)
    End Function

    ''' <summary>A draw of user u dated d in category cs holding the lines nos, with its totals; returns its number.</summary>
    Private Shared Function Seed(u As String, cs As String, d As Date, ParamArray nos As Integer()) As Integer
        Dim no As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("cashMain", "csmYear", Y, "csmNo", 1)
        ' The memo "m" plus the number lets the browse test find a draw in the page; the roster
        ' code is the category code.
        Sql("INSERT INTO cashMain (csmYear,csmNo,csmKind,csmSDate,csmEDate,csmMemo,csCode,crCode,csmCreateUser) VALUES (@y,@no,'0',@d,@d,@m,@cs,@cs,@u)", "@y", Y, "@no", no, "@d", d, "@m", "m" & no, "@cs", cs, "@u", "領用" & u)
        For Each n In nos
            ' One line per payment, with its pay number equal to the payment number.
            Sql("INSERT INTO cashDtl (csmYear,csmNo,acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acmNoPrv) VALUES (@y,@no,@y,@n,1,0,0,0,0,@y,@n,0,0)", "@y", Y, "@no", no, "@n", n)
        Next
        ' The draw's count and amount are recalculated from the lines just written, so with 9101
        ' alone they come to 1 and 10.
        DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(Y, no)
        Return no
    End Function

    ''' <summary>The input tag of the detail-grid box of voucher w.</summary>
    Private Shared Function Box(c As PageClient, w As String) As String
        ' Only the first checkbox whose alt text is the voucher word is returned; a second line of
        ' the same voucher needs Regex.Matches.
        Return Regex.Match(c.Html, "<input name=""[^""]+CBdgSelect""[^>]*alt=""" & w & """[^>]*>").Value
    End Function

    ''' <summary>Ticks (t=False: unticks) the boxes of the vouchers, as the user's clicks post them.</summary>
    Private Shared Sub Tick(c As PageClient, t As Boolean, ParamArray ws As String())
        For Each w In ws
            Dim n As String = Regex.Match(Box(c, w), "name=""([^""]+)""").Groups(1).Value
            ' An unticked checkbox posts nothing, so unticking removes the field rather than
            ' posting an empty value.
            If t Then c.Fields(n) = "on" Else c.Fields.Remove(n)
        Next
    End Sub

    Private Shared Function DrawLines(no As Integer) As String
        Dim l As New List(Of String)
        ' Payment numbers are sorted and joined with commas, which gives a stable text to compare.
        For Each r As DataRow In Rows("SELECT acmNo FROM cashDtl WHERE csmYear=@y AND csmNo=@n ORDER BY acmNo", "@y", Y, "@n", no).Rows : l.Add(r(0).ToString()) : Next
        Return String.Join(",", l)
    End Function

    Private Shared Function Pick(c As PageClient, name As String, v As String) As String
        c.Fields(name) = v
        Return c.Post(, name)
    End Function

    <Fact> Public Sub BrowseFiltersPagesAndSelects()
        ' Eleven DB1 draws and one DB2 draw holding 9101 make twelve, more than a page.
        Dim c = Open("DB", "0", {"DB1", "DB2"}, 9101)
        For i = 1 To 11 : Seed("DB", "DB1", Today) : Next
        Dim last = Seed("DB", "DB2", Today, 9101)
        c.Get(Pg)
        Assert.Contains("href=""FrmShowCash.aspx""", c.Html)
        ' On this page the empty "all" choice comes first.
        Assert.Equal({"", "DB1", "DB2"}, c.Options("ddl_Sort"))
        ' The select targets found, plus one, must give the ten rows of a page.
        Assert.Equal(10, Regex.Matches(c.Html, "DataGrid1\$ctl\d+\$ctl00").Count + 1)
        Dim first = c.Fields("TBCsmNo")
        c.Post(, "DataGrid1$ctl03$ctl00")
        ' The second row's number is one above the first's, so rows are listed in ascending draw
        ' number.
        Assert.Equal(CInt(first) + 1, CInt(c.Fields("TBCsmNo")))
        ' This pager target brings up the second page, which holds the last draw and not the
        ' first.
        c.Post(, "DataGrid1$ctl13$ctl01")
        Assert.Contains(">m" & last & "<", c.Html)
        Assert.DoesNotContain(">m" & first & "<", c.Html)
        Pick(c, "ddl_Sort", "DB2")
        ' The DB2 draw has one line, 9101, worth 10.
        Assert.Equal({last.ToString(), "1", "10"}, {c.Fields("TBCsmNo"), c.Fields("TBCsmCnt"), c.Fields("TBCsmMoney")})
        Assert.Contains("alt=""D9101""", c.Html)
        Pick(c, "DDLSortMonth", (Now.Month Mod 12 + 1).ToString())
        Assert.Equal("", c.Fields("TBCsmNo"))
        ' The CASH12 page has no link to the summary.
        c.Get("FrmCashReceive.aspx?MenuID=CASH12")
        Assert.DoesNotContain("FrmShowCash.aspx", c.Html)
    End Sub

    <Fact> Public Sub FindsDrawByVoucherNumberThroughSearchPopup()
        Dim c = Open("DC", "0", {"DC1"}, 9201, 9202)
        ' no is dated on the first of next month (January when the current month is 12), so
        ' finding it must move the month filter.
        Dim other = Now.Month Mod 12 + 1, no = Seed("DC", "DC1", New Date(Now.Year, other, 1), 9201)
        Seed("DC", "DC1", Today, 9202)
        c.Get("Frmsearchmore1.aspx?cskKind=0&cnPhase=0")
        ' A partial voucher word is searched first, then the full one.
        c.Fields("txtAcmWordNum") = "D920" : c.Post("btnSearch")
        c.Fields("txtAcmWordNum") = "D9201" : c.Post("btnSearch")
        ' The result row calls fnGetInfo with the draw number.
        Assert.Contains("fnGetInfo(&#39;" & no & "&#39;)", c.Html)
        ' With phase 0 the popup shows no return-batch column.
        Assert.DoesNotContain("撥還批號", c.Html)
        c.Get(Pg)
        Pick(c, "TBSearchSql", no.ToString())
        Assert.Equal({no.ToString(), other.ToString()}, {c.Fields("TBCsmNo"), c.Fields("DDLSortMonth")})
        Assert.Contains("alt=""D9201""", c.Html)
        ' The page's search box takes draw numbers; a voucher word gets the not-found message.
        Pick(c, "TBSearchSql", "D9201")
        Assert.Equal({"找不到該筆資料。"}, c.Messages())
        ' An unknown number shows no message and keeps the current selection.
        Pick(c, "TBSearchSql", "999999")
        Assert.Empty(c.Messages())
        Assert.Equal(no.ToString(), c.Fields("TBCsmNo"))
    End Sub

    <Fact> Public Sub AddsDrawWithTickedLinesAndChecksInput()
        Dim c = Open("DD", "0", {"DD1", "DD2"}, 9301, 9302, 9303)
        Seed("DD", "DD1", Today)    ' the selected row is of another category than the new draw
        ' BtnAdd puts the new draw's number into TBCsmNo.
        c.Get(Pg) : c.Post("BtnAdd")
        Dim no = CInt(c.Fields("TBCsmNo"))
        c.Post("BtnSave")
        Assert.Equal({"您尚未選取任何欲支領的資料!"}, c.Messages())
        ' Choosing category DD2 narrows the roster list to DD2.
        Pick(c, "ddl_SortList", "DD2")
        Assert.Equal({"DD2"}, c.Options("ddl_cashRoster"))
        ' 9301 is worth 10 and 9302 is worth 20.
        Tick(c, True, "D9301", "D9302")
        Dim d = c.Fields("TBCsmDate")
        c.Fields("TBCsmCnt") = "2" : c.Fields("TBCsmDate") = "115/13/45" : c.Fields("TBMemo") = "新領用"
        c.Post("BtnSave")
        ' The bad month stops the save, while the ticks and the other fields stay posted for the
        ' next attempt.
        Assert.Equal({"請示日期日期格式錯誤。"}, c.Messages())
        c.Fields("TBCsmDate") = d
        c.Post("BtnSave")
        Assert.Empty(c.Messages())
        Dim r = Rows("SELECT M.csmCnt, M.csmMoney, M.csmMemo, O.csCode FROM cashMain M JOIN cashOrderNo O ON O.cnYear=M.csmYear AND O.cnPhase='0' AND O.cnKind='0' AND O.cnNo=M.csmNo WHERE M.csmYear=@y AND M.csmNo=@n", "@y", Y, "@n", no).Rows(0)
        ' The amount is 10 + 20 = 30, and the phase-0, kind-0 order row carries category DD2.
        Assert.Equal({"2", "30", "新領用", "DD2"}, {r(0).ToString(), CInt(r(1)).ToString(), r(2), r(3)})
        Assert.Equal("9301,9302", DrawLines(no))
        Assert.Equal(no.ToString(), c.Fields("TBCsmNo"))
        ' After the save the same draw is selected, and its lines show ticked.
        Assert.Contains("checked", Box(c, "D9301"))
    End Sub

    <Fact> Public Sub EditsDrawLines()
        Dim c = Open("DE", "0", {"DE1"}, 9401, 9402, 9403)
        c.Get(Pg) : c.Post("BtnEdit")
        ' With no draws there is no row to edit.
        Assert.Equal({"請點選一筆資料。"}, c.Messages())
        Dim no = Seed("DE", "DE1", Today, 9401, 9402)
        c.Get(Pg) : c.Post("BtnEdit")
        Assert.Contains("checked", Box(c, "D9402"))
        Tick(c, False, "D9402") : Tick(c, True, "D9403")
        Dim d = c.Fields("TBCsmDate")
        ' The 30th of February fails the date check.
        c.Fields("TBMemo") = "改" : c.Fields("TBCsmDate") = "115/02/30"
        c.Post("BtnSave")
        Assert.Equal({"請示日期日期格式錯誤。"}, c.Messages())
        c.Fields("TBCsmDate") = d    ' the lines stay as the user left them
        c.Post("BtnSave")
        Assert.Equal("9401,9403", DrawLines(no))
        ' 9401 and 9403 give 2 lines and 10 + 30 = 40.
        Assert.Equal("2|40|改", String.Join("|", Rows("SELECT csmCnt, CAST(csmMoney AS int), csmMemo FROM cashMain WHERE csmYear=@y AND csmNo=@n", "@y", Y, "@n", no).Rows(0).ItemArray))
    End Sub

    <Fact> Public Sub DeletesDrawUnlessALineIsReimbursed()
        Dim c = Open("DF", "1", {"DF1"}, 9501, 9502)
        ' A kind-0 order row numbered 7 is planted, so the kind-1 draw below must start its own
        ' numbering at 1.
        Sql("DELETE FROM cashOrderNo WHERE csCode='DF1';INSERT INTO cashOrderNo (cnYear,cnPhase,cnKind,csCode,cnNo,cnOrderNo) VALUES (@y,'0','0','DF1',0,7)", "@y", Y)
        c.Get("FrmCashReceive.aspx?MenuID=CASH12") : c.Post("BtnAdd")
        Dim no = c.Fields("TBCsmNo")
        Tick(c, True, "D9501") : c.Fields("TBCsmCnt") = "1"
        ' The delete button asks for confirmation in the browser.
        Assert.Contains("confirm(&#39;確定要永久刪除本筆資料?&#39;)", c.Html)
        c.Post("BtnSave")
        Assert.Equal("1", Rows("SELECT cnOrderNo FROM cashOrderNo WHERE cnKind='1' AND csCode='DF1'").Rows(0)(0).ToString())
        c.Post("BtnDelete")
        ' Deleting removes the draw, its lines and its kind-1 order row.
        Assert.Equal(0, Rows("SELECT csmNo FROM cashMain WHERE csmYear=@y AND csmNo=@n UNION ALL SELECT csmNo FROM cashDtl WHERE csmYear=@y AND csmNo=@n UNION ALL SELECT cnNo FROM cashOrderNo WHERE cnKind='1' AND csCode='DF1'", "@y", Y, "@n", no).Rows.Count)
        Dim kept = Seed("DF", "DF1", Today, 9502)
        Sql("UPDATE cashMain SET csmKind='1' WHERE csmYear=@y AND csmNo=@n;INSERT INTO cashDtl1 (csmYear,csmNo,acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1) VALUES (@y,0,@y,9502,1,0,0,0,0,@y,9502,0,0,0)", "@y", Y, "@n", kept)
        c.Get("FrmCashReceive.aspx?MenuID=CASH12")
        ' A draw with a reimbursed line cannot be deleted: the button is disabled and its title
        ' gives the reason.
        Assert.Matches("name=""BtnDelete""[^>]*disabled=""disabled""[^>]*title=""某筆動支已做撥還作業，故無法刪除!""", c.Html)
        Assert.Contains("title=""已做撥還作業，無法取消選取!""", Box(c, "D9502"))
        ' Next month has no draw, so the delete finds nothing.
        Pick(c, "DDLSortMonth", (Now.Month Mod 12 + 1).ToString())
        c.Post("BtnDelete")
        Assert.Equal({"無資料可刪除"}, c.Messages())
    End Sub

    <Fact> Public Sub ScanPopupTicksLinesOfTheDraw()
        Dim c = Open("DG", "0", {"DG1"}, 9601, 9602, 9603, 9604, 9605)
        ' 9602 has a plan and a use category (ticked); 9604 a plan only (locked by the popup, its second line with it); 9605's payment has a voucher group (locked by the page)
        Sql("INSERT INTO actVoucher (acmYear,acmNo,acvNo,acvMoney) VALUES (@y,9604,2,5);INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acpPayYear,acpPayNo,acvPassMoney) VALUES (@y,9604,2,@y,9604,5)", "@y", Y)
        ' 9604's first line loses its use category; 9605's payment gets group G6.
        Sql("DELETE FROM actPlan WHERE plnPlanCode='DP6';INSERT INTO actPlan (plnPlanCode,plnPlanName) VALUES ('DP6','計畫D6');DELETE FROM actOutlay WHERE oulOutlayCode='DO6';INSERT INTO actOutlay (oulOutlayCode,oulOutlayName) VALUES ('DO6','用途D6');" &
            "UPDATE actVoucher SET plnPlanCode='DP6', oulOutlayCode=CASE WHEN acmNo=9604 AND acvNo=1 THEN NULL ELSE 'DO6' END WHERE acmYear=@y AND acmNo IN (9602,9604,9605);UPDATE actPay SET acpGroupNo='G6' WHERE acmYear=@y AND acmNo=9605", "@y", Y)
        c.Get(Pg) : c.Post("BtnAdd")
        ' The client holds one page, so the draw page is saved here and restored after the popup.
        Dim html = c.Html, url = c.Url, f As New Dictionary(Of String, String)(c.Fields)
        c.Get("FrmScanBarCode.aspx?crCode=DG1&csCode=DG1&csmKind=0&intDefYear=" & Y & "&Phase=0&Point=")
        ' D9601 is scanned, then an unknown word gets the not-found message.
        Pick(c, "txt_acmWordNum", "D9601") : Pick(c, "txt_acmWordNum", "D0000")
        Assert.Equal({"找不到該筆資料!"}, c.Messages())
        Pick(c, "txt_acmWordNum", "D9604") : Pick(c, "txt_acmWordNum", "D9602")
        ' 9604 is refused, so 9601 and 9602 give 2 lines and 10 + 20 = 30.
        Assert.Equal({"2", "30"}, {c.Fields("TBCsmCnt"), c.Fields("TBCsmMoney")})
        Pick(c, "txt_acmWordNum", "D9605")
        ' btn_Input leaves a key for the scanned set in txt_infoStream, and the draw page takes
        ' that key through its own voucher box.
        c.Post("btn_Input")
        Dim key = c.Fields("txt_infoStream")
        c.Html = html : c.Url = url : c.Fields = f
        Pick(c, "txt_acmWordNum", "D9603")
        ' A plain voucher word typed into the draw page's box ticks nothing.
        Assert.Equal({"0", "0"}, {c.Fields("TBCsmCnt"), c.Fields("TBCsmMoney")})
        Pick(c, "txt_acmWordNum", key)
        ' The key ticks 9601 and 9602 again (2 lines, 30); 9605 stays unticked because the page
        ' locks it.
        Assert.Equal({"2", "30"}, {c.Fields("TBCsmCnt"), c.Fields("TBCsmMoney")})
        Assert.Contains("checked", Box(c, "D9602"))
        Assert.DoesNotContain("checked", Box(c, "D9603") & Box(c, "D9604") & Box(c, "D9605"))
    End Sub

    <Fact> Public Sub ReloadDropsVanishedLinesAndRecounts()
        Dim c = Open("DH", "0", {"DH1"}, 9701, 9702)
        Dim no = Seed("DH", "DH1", Today, 9701, 9702)
        ' The stored totals are made wrong, and 9702 loses its visa row.
        Sql("UPDATE cashMain SET csmCnt=5, csmMoney=999 WHERE csmYear=@y AND csmNo=@n;DELETE FROM actPayVisa WHERE acmYear=@y AND acmNo=9702", "@y", Y, "@n", no)
        c.Get(Pg) : c.Post("BtnEdit") : c.Post("btn_Reload")
        ' Reloading keeps only 9701, worth 10, and counts again.
        Assert.Equal({"1", "10"}, {c.Fields("TBCsmCnt"), c.Fields("TBCsmMoney")})
        Assert.Equal("9701", DrawLines(no))
        ' The recount is also written back to the stored draw.
        Assert.Equal(1, CInt(Rows("SELECT csmCnt FROM cashMain WHERE csmYear=@y AND csmNo=@n", "@y", Y, "@n", no).Rows(0)(0)))
    End Sub

    <Fact> Public Sub OpensPaymentRecordFromDrawAndScanLists()
        Dim c = Open("DI", "0", {"DI1"}, 9801, 9802)
        Seed("DI", "DI1", Today, 9801)
        ' The voucher link of the first line sends the browser to the payment page with that
        ' voucher word.
        c.Get(Pg) : c.Post(, "DataGrid2$ctl01$lbtn_acmWordNum")
        Assert.EndsWith("/UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=D9801", c.Url.ToString())
        c.Get("FrmScanBarCode.aspx?crCode=DI1&csCode=DI1&csmKind=0&intDefYear=" & Y & "&Phase=0")
        ' The scan popup's list sends the browser to the same payment page.
        Pick(c, "txt_acmWordNum", "D9802") : c.Post(, "DataGrid2$ctl01$lbtn_acmWordNum")
        Assert.EndsWith("/UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=D9802", c.Url.ToString())
    End Sub

    <Fact> Public Sub LocksLinesThatCannotBeDrawn()
        Dim c = Open("DJ", "0", {"DJ1"}, 9901, 9902, 9903)
        ' Plan DP9 gets a non-outlay row for unit DJ, and 9903's budget unit is set to DJ; 9901's
        ' payment gets group G1; 9902 gets a second line that has both plan and use category.
        Sql("DELETE FROM actPlan WHERE plnPlanCode='DP9';INSERT INTO actPlan (plnPlanCode,plnPlanName) VALUES ('DP9','計畫D9');DELETE FROM actNonOutlay WHERE plnPlanCode='DP9';" &
            "INSERT INTO actNonOutlay (nolYear,plnPlanCode,nolUnitNo,nolCode) VALUES (@y,'DP9','DJ','X');UPDATE actVoucher SET plnPlanCode='DP9' WHERE acmYear=@y AND acmNo IN (9902,9903);" &
            "UPDATE actPay SET acpGroupNo='G1' WHERE acmYear=@y AND acmNo=9901;UPDATE actPay SET acpBgtUnitNo='DJ' WHERE acmYear=@y AND acmNo=9903;" &
            "DELETE FROM actOutlay WHERE oulOutlayCode='DO9';INSERT INTO actOutlay (oulOutlayCode,oulOutlayName) VALUES ('DO9','用途D9');INSERT INTO actVoucher (acmYear,acmNo,acvNo,plnPlanCode,oulOutlayCode) VALUES (@y,9902,2,'DP9','DO9');INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acpPayYear,acpPayNo) VALUES (@y,9902,2,@y,9902)", "@y", Y)
        c.Get(Pg) : c.Post("BtnAdd")
        ' A payment with a voucher group is locked, and the title names the group.
        Assert.Contains("disabled=""disabled"" title=""已開傳票:G1。無法異動!""", Box(c, "D9901"))
        ' A line whose plan or use-category name is missing is locked.
        Assert.Contains("disabled=""disabled"" title=""未設定計畫或用途別名稱，無法支領""", Box(c, "D9902"))
        Assert.Contains("disabled", Regex.Matches(c.Html, "<input name=""[^""]+CBdgSelect""[^>]*alt=""D9902""[^>]*>")(1).Value)    ' its second line, which has both names
        ' 9903 stays open for drawing even though its budget unit matches the non-outlay row.
        Assert.DoesNotContain("disabled", Box(c, "D9903"))
    End Sub
End Class
