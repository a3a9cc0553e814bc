Imports System.Text.RegularExpressions

''' <summary>FrmCashReturn, the maker's jobs (menu mod 4): browse, search, find, create, edit, delete, scan, reload, payment link.</summary>
Public Class CashReturnMakerTests
    ''' <summary>
    ''' The year in the ROC calendar, which is the Gregorian year minus 1911. Every csmYear and
    ''' acmYear that the helpers write uses it, and so does the date text D builds.
    ''' </summary>
    Private Shared ReadOnly Y As Integer = Today.Year - 1911
    ''' <summary>
    ''' M2 is another month in the same year as M. It is the next month, except in December, where
    ''' it is 11. This keeps New Date(Today.Year, mm, 1) in Batch inside the current year. For
    ''' example, month 5 gives 6 and month 12 gives 11.
    ''' </summary>
    Private Shared ReadOnly M As Integer = Today.Month, M2 As Integer = If(Today.Month = 12, 11, Today.Month + 1)

    ''' <summary>Person R4u (還款u) keeping category/roster R4u of kind 0, without earlier batches, with paid lines n (voucher R4Wn, money n mod 1000); signed in.</summary>
    Private Shared Function Maker(u As String, ParamArray lines() As Integer) As PageClient
        Dim name As String = "還款" & u
        ' The person and a kind-0 custodian row share the code R4+u as both category and roster.
        ' Each test letter therefore works in its own category and does not see other tests'
        ' batches.
        AddPerson("R4" & u, name, "R4U", "還款單位")
        AddCustodian("0", name, "R4" & u, "R4" & u)
        ' Leftovers of earlier runs are removed in a set order. The detail rows of this person's
        ' batches go first, because their subquery still needs the cashMain1 rows. Then the main
        ' rows go, then the order numbers whose csCode starts with R4+u.
        Sql("DELETE FROM cashDtl1 WHERE csmYear=@y AND csmNo IN (SELECT csmNo FROM cashMain1 WHERE csmYear=@y AND csmCreateUser=@u);DELETE FROM cashMain1 WHERE csmCreateUser=@u;DELETE FROM cashOrderNo WHERE csCode LIKE @c", "@y", Y, "@u", name, "@c", "R4" & u & "%")
        For Each n As Integer In lines
            ' Each line n becomes a payment with voucher text R4Wn and money n mod 1000. For
            ' example, 10401 gives 401. The expected totals later are sums of these, such as
            ' 401+402=803.
            AddPaymentLine(Y, n, "R4W" & n, "R4" & u, n Mod 1000, "R4U")
        Next
        ' The client signs in as R4u and opens the maker menu CASH21, so the returned client
        ' already holds the page's form fields.
        Dim c As New PageClient("R4" & u)
        c.Get("FrmCashReturn.aspx?MenuID=CASH21")
        Return c
    End Function

    ''' <summary>A batch put straight into the tables: number b of person u, category cs, dated day 1 of month mm, with lines.</summary>
    Private Shared Sub Batch(u As String, b As String, cs As String, mm As Integer, Optional pass As String = "0", Optional ByVal line As Integer = 0)
        ' The new csmNo is the year's current maximum plus 1, or 1 when ISNULL finds no rows,
        ' computed inside the same INSERT … SELECT. The start and end dates are both day 1 of
        ' month mm, and the kind is always '0'.
        Sql("INSERT INTO cashMain1 (csmYear,csmNo,csmKind,csmSDate,csmEDate,csmBatchNo,csCode,csmPassFlag,csmCreateUser) SELECT @y,ISNULL(MAX(csmNo),0)+1,'0',@d,@d,@b,@c,@p,@u FROM cashMain1 WHERE csmYear=@y",
            "@y", Y, "@d", New Date(Today.Year, mm, 1), "@b", b, "@c", cs, "@p", pass, "@u", "還款" & u)
        ' The detail row finds its batch through csmBatchNo, so batch numbers must differ between
        ' calls. The payment and voucher numbers both equal line, and the voucher row is 1.
        If line > 0 Then Sql("INSERT INTO cashDtl1 (csmYear,csmNo,acmYear,acmNo,acvNo,acpPayYear,acpPayNo) SELECT @y,csmNo,@y,@n,1,@y,@n FROM cashMain1 WHERE csmBatchNo=@b", "@y", Y, "@n", line, "@b", b)
    End Sub

    ''' <summary>ROC date text of day dd of month mm.</summary>
    Private Shared Function D(mm As Integer, dd As Integer) As String
        ' The parts are zero padded. For example, month 3, day 9 gives Y/03/09.
        Return Y & "/" & mm.ToString("00") & "/" & dd.ToString("00")
    End Function

    ''' <summary>Name of the select box of voucher R4Wn in grid 2 ("" when not listed).</summary>
    Private Shared Function Box(c As PageClient, n As Integer) As String
        ' The pattern needs the name attribute before alt on the same input. A failed match gives
        ' an empty group value, which callers read as "not listed".
        Return Regex.Match(c.Html, "name=""([^""]+\$CBdgSelect)""[^>]*alt=""R4W" & n & """").Groups(1).Value
    End Function

    ''' <summary>Ticks the lines (and their count, as the page script does), sets the dates and saves.</summary>
    Private Shared Sub Save(c As PageClient, sDate As String, eDate As String, ParamArray lines() As Integer)
        For Each n As Integer In lines
            c.Fields(Box(c, n)) = "on"
        Next
        ' PageClient runs no page script, so the tick count that the browser's script would fill
        ' in is set here by hand.
        c.Fields("TBCsmCnt") = lines.Length & ""
        c.Fields("TBCsmSDate") = sDate : c.Fields("TBCsmEDate") = eDate
        c.Post("BtnSave")
    End Sub

    ''' <summary>Batch numbers listed in grid 1.</summary>
    Private Shared Function Listed(c As PageClient) As String
        ' A grid-1 row is recognised by a text cell followed by a number cell and a d/d/d date
        ' cell. The first cell's text is taken as the batch number, and the values are joined with
        ' commas in page order.
        Return String.Join(",", From x As Match In Regex.Matches(c.Html, "<td>([^<>]+)</td><td>\d+</td><td>\d+/\d+/\d+</td>") Select x.Groups(1).Value)
    End Function

    ''' <summary>Lines "acmNo:csmOrderFlag" of the batch shown in the form, and each given line's group number.</summary>
    Private Shared Function Stored(c As PageClient, ParamArray lines() As Integer) As String
        ' The lines come from the database, not the page. The batch number shown in TBCsmBatchNo
        ' picks the detail rows, which are ordered by acmNo, for example "10401:1,10402:2".
        Dim s As String = String.Join(",", From r As DataRow In Rows("SELECT acmNo,csmOrderFlag FROM cashDtl1 D JOIN cashMain1 M ON M.csmYear=D.csmYear AND M.csmNo=D.csmNo WHERE M.csmBatchNo=@b ORDER BY acmNo", "@b", c.Fields("TBCsmBatchNo")).Rows Select r(0) & ":" & r(1))
        For Each n As Integer In lines
            ' For each given payment this appends "|" and its acpGroupNo, which shows as nothing
            ' between the bars when the payment is in no batch. Rows(0) needs an actPay row to
            ' exist.
            s &= "|" & Rows("SELECT acpGroupNo FROM actPay WHERE acmYear=@y AND acmNo=@n", "@y", Y, "@n", n).Rows(0)(0)
        Next
        Return s
    End Function

    <Fact> Public Sub BrowsesAndFiltersBatches()
        ' A second category, R4B2, for the same person gives ddl_Sort a value to filter to.
        AddCustodian("0", "還款B", "R4B2", "R4B2")
        Dim c As PageClient = Maker("B", 10101)
        For i As Integer = 1 To 11
            Batch("B", "R4B" & i.ToString("00"), "R4B", M, , If(i = 2, 10101, 0))
        Next
        Batch("B", "R4B12", "R4B2", M, "1")
        Batch("B", "R4B13", "R4B", M2)
        c.Get("FrmCashReturn.aspx?MenuID=CASH21")
        ' Twelve batches fall in month M. The first page lists ten of them, and the first listed
        ' batch is loaded into the form. R4B13 is absent because it lies in month M2.
        Assert.Equal("R4B01,R4B02,R4B03,R4B04,R4B05,R4B06,R4B07,R4B08,R4B09,R4B10", Listed(c))
        Assert.Equal("R4B01", c.Fields("TBCsmBatchNo"))
        ' This takes the __doPostBack target of DataGrid1's ">" pager link and posts it, moving to
        ' page 2.
        c.Post(, Regex.Match(c.Html, "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">&gt;").Groups(1).Value)
        Assert.Equal("R4B11,R4B12", Listed(c))
        c.Fields("ddl_Sort") = "R4B2" : c.Post(, "ddl_Sort")
        Assert.Equal("R4B12", Listed(c))
        ' With the category filter cleared, pass flag 1 still leaves only R4B12, the one batch
        ' made with flag "1".
        c.Fields("ddl_Sort") = "" : c.Fields("ddl_PassFlag") = "1" : c.Post(, "ddl_PassFlag")
        Assert.Equal("R4B12", Listed(c))
        c.Fields("ddl_PassFlag") = "" : c.Fields("DDLSortMonth") = M2 & "" : c.Post(, "DDLSortMonth")
        Assert.Equal("R4B13", Listed(c))
        c.Fields("DDLSortMonth") = M & "" : c.Post(, "DDLSortMonth")
        ' ctl01 is the header row, so ctl03 is the second data row, R4B02, the batch holding
        ' payment 10101.
        c.Post(, "DataGrid1$ctl03$ctl00")
        Assert.Equal("R4B02", c.Fields("TBCsmBatchNo"))
        Assert.NotEqual("", Box(c, 10101))
    End Sub

    <Fact> Public Sub SearchesThroughTheDialog()
        Dim c As PageClient = Maker("D", 10201)
        Batch("D", "R4D1", "R4D", M)
        Batch("D", "R4D2", "R4D", M, , 10201)
        ' Opening the dialog page only checks that it has its voucher field. Its result is then
        ' posted directly through TBFindSql.
        Assert.Contains("TBAcmWordNum", New PageClient("R4D").Get("FrmSearchCash1.aspx"))
        ' the values FrmSearchCash1's script sends for voucher R4W10201
        c.Fields("TBFindSql") = "b=&n=R4W10201&m="
        c.Post("BtnSearch")
        Assert.Equal("R4D2", Listed(c))
        Assert.Equal("R4D2", c.Fields("TBCsmBatchNo"))
    End Sub

    <Fact> Public Sub FindsABatchByItsNumber()
        Dim c As PageClient = Maker("E", 10301)
        Batch("E", "R4E1", "R4E", M)
        Batch("E", "R4E2", "R4E", M2, , 10301)
        Dim s As New PageClient("R4E")
        ' The lookup page is opened for kind 0, phase 1, mod 4. Searching by voucher text returns
        ' a fnGetInfo call naming the batch that holds the voucher.
        s.Get("Frmsearchmore1.aspx?cskKind=0&cnPhase=1&mod=4")
        s.Fields("txtAcmWordNum") = "R4W10301" : s.Post("btnSearch")
        Assert.Contains("fnGetInfo(&#39;R4E2&#39;)", s.Html)
        ' Posting a batch number in TBSearchSql also moves the month filter to that batch's month
        ' (M2) before the batch is selected.
        c.Fields("TBSearchSql") = "R4E2" : c.Post(, "TBSearchSql")
        Assert.Equal(M2 & "", c.Fields("DDLSortMonth"))
        Assert.Equal("R4E2", c.Fields("TBCsmBatchNo"))
        Assert.NotEqual("", Box(c, 10301))
        ' An unknown batch number gives no alert and leaves the current batch in the form.
        c.Fields("TBSearchSql") = "R4E9" : c.Post(, "TBSearchSql")
        Assert.Empty(c.Messages())
        Assert.Equal("R4E2", c.Fields("TBCsmBatchNo"))
    End Sub

    <Fact> Public Sub CreatesABatch()
        AddCustodian("0", "還款F", "R4F2", "R4F2")
        Dim c As PageClient = Maker("F", 10401, 10402, 10403)
        Batch("F", "R4F0", "R4F2", M)    ' the selected row is of another category than the new batch
        c.Get("FrmCashReturn.aspx?MenuID=CASH21")
        ' BtnAdd starts a new batch. Saving with nothing ticked is refused with the "nothing
        ' selected" alert.
        c.Post("BtnAdd")
        c.Post("BtnSave")
        Assert.Equal({"您尚未選取任何欲撥還的資料!"}, c.Messages())
        ' A blank start date and an end date with month 13 and day 45 produce two errors, which
        ' arrive joined by CRLF in one alert.
        Save(c, "", "115/13/45", 10401, 10402)
        Assert.Equal({"撥還開始日期不得為空白。" & vbCrLf & "撥還結束日期格式錯誤。"}, c.Messages())
        c.Fields("TBCsmSDate") = D(M2, 1) : c.Fields("TBCsmEDate") = D(M2, 9)    ' the ticks stay after a refused save
        c.Post("BtnSave")
        Assert.Empty(c.Messages())
        Dim b As String = c.Fields("TBCsmBatchNo")
        ' The two saved lines get order flags 1 and 2, and both payments take the new batch number
        ' as their group. Payment 10403 was never ticked, so it has no group.
        Assert.Equal("10401:1,10402:2|" & b & "|" & b & "|", Stored(c, 10401, 10402, 10403))
        ' The count is 2 and the money is 401+402=803.
        Assert.Equal("2|803", String.Join("|", Rows("SELECT csmCnt,CAST(csmMoney AS int) FROM cashMain1 WHERE csmBatchNo=@b", "@b", b).Rows(0).ItemArray))
        ' The order number is kept under R4F, the new batch's own category, and not under R4F2 of
        ' the row selected earlier.
        Assert.Equal(1, Rows("SELECT * FROM cashOrderNo WHERE cnPhase='1' AND csCode='R4F'").Rows.Count)
        ' The second line's actPayVisa detail number is 2, the same as its order flag.
        Assert.Equal("2", Rows("SELECT FK_DetailNo FROM actPayVisa WHERE acmYear=@y AND acmNo=10402", "@y", Y).Rows(0)(0) & "")
        ' the page moves to the new batch's month and shows it with its lines
        Assert.Equal(M2 & "", c.Fields("DDLSortMonth"))
        ' After the save, grid 2 shows only the batch's own lines.
        Assert.True(Box(c, 10401) <> "" And Box(c, 10403) = "")
    End Sub

    <Fact> Public Sub EditsABatch()
        Dim c As PageClient = Maker("G", 10501, 10502, 10503)
        c.Post("BtnAdd")
        Save(c, D(M, 1), D(M, 2), 10501, 10502)
        c.Post("BtnEdit")
        ' Removing the field unticks 10502, just as a cleared box sends nothing from a browser.
        c.Fields.Remove(Box(c, 10502))
        Save(c, D(M, 1), D(M, 3), 10503, 10501)
        Dim b As String = c.Fields("TBCsmBatchNo")
        ' 10502 is released from the batch, so its group is empty, while 10501 and 10503 are
        ' stored. The money is 501+503=1004.
        Assert.Equal("10501:1,10503:2|" & b & "||" & b, Stored(c, 10501, 10502, 10503))
        Assert.Equal("1004", Rows("SELECT CAST(csmMoney AS int) FROM cashMain1 WHERE csmBatchNo=@b", "@b", b).Rows(0)(0) & "")
    End Sub

    <Fact> Public Sub DeletesABatch()
        Dim c As PageClient = Maker("H", 10601, 10602)
        c.Post("BtnAdd")
        Save(c, D(M, 1), D(M, 2), 10601, 10602)
        ' The delete button carries a confirm prompt in the page. PageClient posts without
        ' answering it.
        Assert.Contains("確定要永久刪除本筆資料?", c.Html)
        c.Post("BtnDelete")
        ' No detail rows remain, and both payments' group numbers are cleared.
        Assert.Equal("||", Stored(c, 10601, 10602))
        Assert.Equal(0, Rows("SELECT csmNo FROM cashMain1 WHERE csmCreateUser='還款H' UNION ALL SELECT cnNo FROM cashOrderNo WHERE csCode='R4H'").Rows.Count)
    End Sub

    <Fact> Public Sub TicksLinesByScan()
        Dim c As PageClient = Maker("I", 10701, 10702, 10703)
        Sql("UPDATE actPay SET acpGroupNo='R4GX' WHERE acmYear=@y AND acmNo=10703", "@y", Y)    ' locked: in a batch already
        c.Post("BtnAdd")
        ' The maker page's HTML, URL and a copy of its fields are kept so the test can return to
        ' the page after the scanner dialog.
        Dim h As String = c.Html, u As Uri = c.Url, f As New Dictionary(Of String, String)(c.Fields)
        c.Get("FrmScanBarCode.aspx?crCode=R4I&csCode=R4I&csmKind=0&intDefYear=" & Y & "&Phase=1&Point=")
        ' The scans are the two free vouchers, the locked 10703 and the unknown R4WX. The alert
        ' checked next is the one from the last post.
        For Each w As String In {"R4W10701", "R4W10702", "R4W10703", "R4WX"}
            c.Fields("txt_acmWordNum") = w : c.Post(, "txt_acmWordNum")
        Next
        Assert.Equal({"找不到該筆資料!"}, c.Messages())
        c.Post("btn_Input")
        ' btn_Input leaves the collected scan result in txt_infoStream. It is carried back to the
        ' maker page as key.
        Dim key As String = c.Fields("txt_infoStream")
        ' Restoring the kept state acts as closing the dialog.
        c.Html = h : c.Url = u : c.Fields = f
        c.Fields("txt_acmWordNum") = "R4W10701" : c.Post(, "txt_acmWordNum")
        ' A plain voucher text posted on its own ticks nothing, so the count and money stay 0.
        Assert.Equal("0|0", c.Fields("TBCsmCnt") & "|" & c.Fields("TBCsmMoney"))
        c.Fields("txt_acmWordNum") = key : c.Post(, "txt_acmWordNum")
        ' The scan result ticks 10701 and 10702, giving 701+702=1403. The locked 10703 stays out.
        Assert.Equal("2|1403", c.Fields("TBCsmCnt") & "|" & c.Fields("TBCsmMoney"))
        Assert.True(c.Fields.ContainsKey(Box(c, 10702)) And Not c.Fields.ContainsKey(Box(c, 10703)))
        c.Fields("TBCsmSDate") = D(M, 1)
        c.Post("BtnSave")
        Assert.StartsWith("10701:1,10702:2", Stored(c))
    End Sub

    <Fact> Public Sub ReloadsTheTotals()
        Dim c As PageClient = Maker("J", 10801, 10802)
        c.Post("BtnAdd")
        Save(c, D(M, 1), D(M, 2), 10801, 10802)
        ' The database is changed under the saved batch. 10801's pass money becomes 123, and 10802
        ' loses its visa row.
        Sql("UPDATE actPayVisa SET acvPassMoney=123 WHERE acmYear=@y AND acmNo=10801;DELETE FROM actPayVisa WHERE acmYear=@y AND acmNo=10802", "@y", Y)
        c.Post("BtnEdit")
        ' btn_Reload recounts from the database, giving 1 line and 123. The next assertion shows
        ' the same values written to cashMain1.
        c.Post("btn_Reload")
        Assert.Equal("1|123", c.Fields("TBCsmCnt") & "|" & c.Fields("TBCsmMoney"))
        Assert.Equal("1|123", String.Join("|", Rows("SELECT csmCnt,CAST(csmMoney AS int) FROM cashMain1 WHERE csmBatchNo=@b", "@b", c.Fields("TBCsmBatchNo")).Rows(0).ItemArray))
        Assert.StartsWith("10801:1|", Stored(c, 10801))
    End Sub

    <Fact> Public Sub OpensThePaymentRecord()
        Dim c As PageClient = Maker("K", 10851)
        Batch("K", "R4K1", "R4K", M, , 10851)
        c.Get("FrmCashReturn.aspx?MenuID=CASH21")
        ' This posts the link whose title is the voucher text. The page then redirects to the
        ' payment page with that voucher.
        c.Post(, Regex.Match(c.Html, "title=""R4W10851"" class=""\d+"" href=""javascript:__doPostBack\(&#39;([^&]+)&#39;").Groups(1).Value)
        Assert.EndsWith("/UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=R4W10851", c.Url.ToString())
    End Sub

    <Fact> Public Sub OwnAndUnitMenusNarrowTheCandidates()
        Dim c As PageClient = Maker("L", 10901, 10903)
        ' Payment 10902 belongs to another person, R4M, in the same unit, R4U.
        AddPaymentLine(Y, 10902, "R4W10902", "R4M", 902, "R4U")
        ' The earlier row is deleted first so a rerun does not insert a duplicate cashDtl row
        ' (csmNo 0) for 10903.
        Sql("DELETE FROM cashDtl WHERE csmYear=@y AND csmNo=0 AND acmNo=10903;INSERT INTO cashDtl (csmYear,csmNo,acmYear,acmNo,acvNo,acpPayYear,acpPayNo) VALUES (@y,0,@y,10903,1,@y,10903)", "@y", Y)
        Dim seen As New List(Of String)
        For Each menu As String In {"CASH21", "CASH25", "CASH24"}
            c.Get("FrmCashReturn.aspx?MenuID=" & menu)
            ' For each menu the test records whether the unit box and the own-only field exist,
            ' then which of the three candidates appear after BtnAdd.
            Dim unitBox As Boolean = c.Html.Contains("CBAccUnitPassFlag"), own As Boolean = c.Fields.ContainsKey("cbCskUser")
            c.Post("BtnAdd")
            seen.Add(menu & ":" & unitBox & own & (Box(c, 10901) <> "") & (Box(c, 10902) <> "") & (Box(c, 10903) <> ""))
        Next
        ' CASH21 lists all three candidates. CASH25 has the own field and drops R4M's 10902.
        ' CASH24 has the unit box and lists only 10903.
        Assert.Equal("CASH21:FalseFalseTrueTrueTrue,CASH25:FalseTrueTrueFalseTrue,CASH24:TrueFalseFalseFalseTrue", String.Join(",", seen))
    End Sub
    <Fact> Public Sub LocksLinesThatCannotBeReturned()
        Dim c As PageClient = Maker("L", 10901, 10902)
        ' A named plan is given to 10902's first voucher row. A second voucher row is added with
        ' both a named plan and a named outlay, plus its visa row. The plan and outlay rows are
        ' deleted first so reruns insert cleanly.
        Sql("DELETE FROM actPlan WHERE plnPlanCode='R4P';INSERT INTO actPlan (plnPlanCode,plnPlanName) VALUES ('R4P','計畫R4');UPDATE actVoucher SET plnPlanCode='R4P' WHERE acmYear=@y AND acmNo=10902;" &
            "DELETE FROM actOutlay WHERE oulOutlayCode='R4O';INSERT INTO actOutlay (oulOutlayCode,oulOutlayName) VALUES ('R4O','用途R4');INSERT INTO actVoucher (acmYear,acmNo,acvNo,plnPlanCode,oulOutlayCode) VALUES (@y,10902,2,'R4P','R4O');INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acpPayYear,acpPayNo) VALUES (@y,10902,2,@y,10902)", "@y", Y)
        c.Post("BtnAdd")
        Assert.DoesNotContain("disabled", Regex.Match(c.Html, "<input[^>]*alt=""R4W10901""[^>]*>").Value)
        ' The first box of 10902 is disabled and carries the title about a missing plan or outlay
        ' name.
        Assert.Contains("disabled=""disabled"" title=""未設定計畫或用途別名稱，無法支領""", Regex.Match(c.Html, "<input[^>]*alt=""R4W10902""[^>]*>").Value)
        Assert.Contains("disabled", Regex.Matches(c.Html, "<input name=""[^""]+CBdgSelect""[^>]*alt=""R4W10902""[^>]*>")(1).Value)    ' its second line, which has both names
    End Sub
End Class
