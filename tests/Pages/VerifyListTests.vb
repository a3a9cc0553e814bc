Imports System.Text.RegularExpressions

''' <summary>FrmCashVerifyList (bulk approval and send-back of return batches), FrmCashReject and FrmTestPar.</summary>
Public Class VerifyListTests

    ''' <summary>Signs VA (V審核) in, who passes the batches of V保管's category cs, inserts batches {csmNo, pass flag, unit flag, pass user} of cs with one line each, and opens the menu.</summary>
    Private Shared Function Open(menu As String, cs As String, ParamArray b()() As Object) As PageClient
        ' Creates the approver under user number VA, the number the client signs in with below, so
        ' the page runs as V審核.
        AddPerson("VA", "V審核", "V01", "V單位")
        AddCustodian("0", "V保管", cs, cs, "1")
        ' Leaves V保管 with category cs only and makes V審核 its single pass user, so the approver
        ' sees just this test's category; the deletes stop earlier runs from adding categories or
        ' approvers.
        Sql("DELETE FROM cashKindUser WHERE cskUser='V保管' AND csCode<>@cs; DELETE FROM cashKindUserPass WHERE cskUser='V保管'; INSERT INTO cashKindUserPass (cskKind, cskUser, cupPassUser) VALUES ('0', 'V保管', 'V審核')", "@cs", cs)
        For Each r In b
            ' Each batch is cleared first so a rerun starts from the same rows. It is then
            ' inserted in year 115 with batch number csmNo and one line whose voucher and payment
            ' numbers are also csmNo. The line's pass and return flags both copy the batch pass
            ' flag; the unit flag is set on the main row only.
            Sql("DELETE FROM cashMain1 WHERE csmYear=115 AND csmNo=@n; DELETE FROM cashDtl1 WHERE csmYear=115 AND csmNo=@n;" &
                "INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmBatchNo, csCode, csmPassFlag, csmUnitPassFlag, csmPassUser, csmCreateUser) VALUES (115, @n, '0', @n, @cs, @p, @u, @pu, 'V保管');" &
                "INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acpPayYear, acpPayNo, csmPassFlag, csmReturnFlag) VALUES (115, @n, 115, @n, 1, 115, @n, @p, @p)",
                "@n", r(0), "@cs", cs, "@p", r(1), "@u", r(2), "@pu", r(3))
        Next
        Dim c As New PageClient("VA")
        ' MenuID picks the page's mode: CASH51 and CASH55 for accounting approval, CASH52 for
        ' accounting send-back, CASH53 for unit approval and CASH54 for unit send-back.
        c.Get("FrmCashVerifyList.aspx?MenuID=" & menu)
        Return c
    End Function

    ''' <summary>Sets the page size through TBPageQty's postback.</summary>
    Private Shared Sub PageQty(c As PageClient, qty As String)
        c.Fields("TBPageQty") = qty
        ' The field must be set before posting, because Post copies Fields. Naming TBPageQty as
        ' event target plays the box's auto-postback.
        c.Post(, "TBPageQty")
    End Sub

    ''' <summary>The name prefix of batch n's grid row.</summary>
    Private Shared Function Row(c As PageClient, n As Integer) As String
        ' The row label's title holds the batch number, and its id part, such as ctl03, gives the
        ' prefix DataGrid1$ctl03 shared by the row's box and reason field. A batch not on the page
        ' yields only DataGrid1$.
        Return "DataGrid1$" & Regex.Match(c.Html, "DataGrid1_(ctl\d+)_lab_ItemNum_\d+"" title=""" & n & """").Groups(1).Value
    End Function

    ''' <summary>Ticks or unticks the box of batch n (optionally with a reason).</summary>
    Private Shared Sub Tick(c As PageClient, n As Integer, tick As Boolean, Optional reason As String = Nothing)
        ' A browser posts nothing for an unticked box, so unticking removes the field rather than
        ' emptying it.
        If tick Then c.Fields(Row(c, n) & "$CBdgSelect") = "on" Else c.Fields.Remove(Row(c, n) & "$CBdgSelect")
        If reason IsNot Nothing Then c.Fields(Row(c, n) & "$txt_RejectCause") = reason
    End Sub

    ''' <summary>The csmNo of the listed batches.</summary>
    Private Shared Function Listed(c As PageClient) As String
        Return String.Join(",", Regex.Matches(c.Html, "lab_ItemNum_\d+"" title=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ''' <summary>"pass flag,unit flag,pass user,unit user,pass date,line pass,line unit,line return,reason" of batch n.</summary>
    Private Shared Function State(n As Integer) As String
        ' NULL columns come out as empty text, and the pass date as yyyy/mm/dd. A missing batch
        ' makes Rows(0) throw.
        Return String.Join(",", Rows("SELECT M.csmPassFlag, M.csmUnitPassFlag, M.csmPassUser, M.csmUnitPassUser, CONVERT(varchar(10), M.csmPassDate, 111), D.csmPassFlag, D.csmUnitPassFlag, D.csmReturnFlag, D.csmRejectCause FROM cashMain1 M JOIN cashDtl1 D ON D.csmYear=M.csmYear AND D.csmNo=M.csmNo WHERE M.csmYear=115 AND M.csmNo=@n", "@n", n).Rows(0).ItemArray)
    End Function

    <Fact>
    Public Sub ListsAndPagesUnitBatches()
        ' Only 13004 has its unit flag set, so the unit list shows the other three and the count
        ' reads 3.
        Dim c = Open("CASH53", "V1", {13001, "0", "0", Nothing}, {13002, "0", "0", Nothing}, {13003, "0", "0", Nothing}, {13004, "0", "1", Nothing})
        Assert.Equal("13001,13002,13003", Listed(c))
        Assert.Contains("id=""lab_Count"">3<", c.Html)
        PageQty(c, "2")
        Assert.Equal("13001,13002", Listed(c))
        ' Posts the first grid postback link in the page, which at two rows a page leads to the
        ' page holding 13003.
        c.Post(, Regex.Match(c.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]+)&#39;").Groups(1).Value)
        Assert.Equal("13003", Listed(c))
        ' A non-number, zero and an empty size each fall back to 20, putting all three batches on
        ' one page again.
        For Each bad In {"abc", "0", ""}
            PageQty(c, bad)
            Assert.Equal("20", c.Fields("TBPageQty"))
            Assert.Equal("13001,13002,13003", Listed(c))
        Next
    End Sub

    <Fact>
    Public Sub ApprovesTickedBatchesForAccounting()
        Dim c = Open("CASH51", "V2", {13021, "0", "0", Nothing}, {13022, "0", "0", Nothing}, {13023, "0", "0", "X"})
        PageQty(c, "999")
        ' 13023 already names pass user X, so its box is disabled and PageClient leaves it out of
        ' the post.
        Assert.Contains(Row(c, 13023) & "$CBdgSelect"" disabled", c.Html)
        Tick(c, 13021, True) : Tick(c, 13022, True)
        ' The date is entered with year 115 and reads back in State with the year 1911 higher.
        c.Fields("txt_PassDate") = "115/01/05"
        c.Post("btn_Save")
        Assert.Equal({"已儲存!"}, c.Messages())
        ' Saving sets the batch pass flag, pass user and date, and the line's pass and return
        ' flags, and it leaves both unit fields empty.
        Assert.Equal("1,0,V審核,,2026/01/05,1,0,1,", State(13021))
        Assert.Equal("1,0,V審核,,2026/01/05,1,0,1,", State(13022))
        Assert.Equal("0,0,X,,,0,0,0,", State(13023))
        Assert.DoesNotContain("title=""13021""", c.Html)
        ' AutoPass: a batch accounting has seen before is open again and passes the unit too; a new one does not
        c = Open("CASH55", "V2", {13024, "0", "0", "X"}, {13025, "0", "0", Nothing})
        PageQty(c, "999")
        Tick(c, 13024, True) : Tick(c, 13025, True)
        c.Post("btn_Save")
        Assert.StartsWith("1,1,V審核,V審核,", State(13024))
        Assert.EndsWith(",1,1,1,", State(13024))
        Assert.StartsWith("1,0,V審核,,", State(13025))
    End Sub

    <Fact>
    Public Sub ApprovesUnitBatchesPageByPage()
        ' 13011 is already passed by accounting, so on the unit page its box is disabled.
        Dim c = Open("CASH53", "V3", {13011, "1", "0", "X"}, {13012, "0", "0", Nothing}, {13013, "0", "0", Nothing})
        Assert.Contains(Row(c, 13011) & "$CBdgSelect"" disabled", c.Html)
        PageQty(c, "2")
        ' At two rows a page this moves to the second page, where 13013 is ticked and saved.
        c.Post(, Regex.Match(c.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]+)&#39;").Groups(1).Value)
        Tick(c, 13013, True)
        c.Post("btn_Save")
        Assert.Equal({"已儲存!"}, c.Messages())
        Assert.Equal("13011,13012", Listed(c))
        Tick(c, 13012, True)
        c.Post("btn_Save")
        Assert.Equal("13011", Listed(c))
        ' Unit approval sets only the unit flags and the unit pass user; the pass user and date
        ' stay as inserted.
        Assert.Equal("0,1,,V審核,,0,1,0,", State(13012))
        Assert.Equal("0,1,,V審核,,0,1,0,", State(13013))
        Assert.Equal("1,0,X,V審核,,1,0,1,", State(13011))
    End Sub

    <Fact>
    Public Sub SendsBackUntickedBatches()
        ' All three are passed by accounting. 13031 and 13032 are unticked with reasons, and 13033
        ' is posted as loaded.
        Dim c = Open("CASH52", "V4", {13031, "1", "1", "X"}, {13032, "1", "0", "X"}, {13033, "1", "0", "X"})
        PageQty(c, "999")
        Tick(c, 13031, False, "缺發票") : Tick(c, 13032, False, "金額錯")
        c.Post("btn_Save")
        Assert.Equal({"已儲存!"}, c.Messages())
        ' A send-back clears the batch pass flag and every line flag, and it records the approver,
        ' a date and the reason. The batch unit flag is kept.
        Assert.Matches("^0,1,V審核,,[\d/]+,0,0,0,缺發票$", State(13031))
        Assert.Matches("^0,0,V審核,,[\d/]+,0,0,0,金額錯$", State(13032))
        Assert.Equal("1,0,X,,,1,0,1,", State(13033))
        ' Only the first 1303x number in the list is compared, so rows from outside this test do
        ' not matter.
        Assert.Equal("13033", Regex.Match(Listed(c), "1303\d").Value)
        ' unit: only the unticked batch goes back; one accounting has passed is locked (its box not posted) and stays
        c = Open("CASH54", "V5", {13034, "1", "1", "X"}, {13035, "0", "1", Nothing}, {13036, "0", "1", Nothing})
        Tick(c, 13035, False) : Tick(c, 13034, False)
        c.Post("btn_Save")
        Assert.Equal("13034,13036", Listed(c))
        Assert.Equal("1,1,X,V審核,,1,1,1,", State(13034))
        ' A unit send-back clears the unit flags and the line flags and records the approver as
        ' unit pass user.
        Assert.Equal("0,0,,V審核,,0,0,0,", State(13035))
    End Sub

    <Fact>
    Public Sub RejectListsLinesOfYear98Batch0()
        For Each n In {13901, 13902}
            AddPaymentLine(98, n, "V98-" & n, "VA", 50)
            ' Each line is deleted before insertion, so reruns leave one copy in year 98, batch 0.
            Sql("DELETE FROM cashDtl WHERE csmYear=98 AND csmNo=0 AND acmNo=@n; INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acpPayYear, acpPayNo) VALUES (98, 0, 98, @n, 1, 98, @n)", "@n", n)
        Next
        Dim html As String = New PageClient().Get("FrmCashReject.aspx")
        Assert.Contains("<td>V98-13901</td>", html)
        Assert.Contains("<td>V98-13902</td>", html)
    End Sub

    <Fact>
    Public Sub TestParRenders()
        Assert.Contains("id=""Button1""", New PageClient().Get("FrmTestPar.aspx"))
    End Sub

End Class
