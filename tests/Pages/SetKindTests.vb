Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>FrmSetKind (custodian assignment) driven over HTTP: browse/sort/page, find, add, edit, delete, switch kind.</summary>
Public Class SetKindTests

    ''' <summary>Categories (of no real kind) and rosters K1, K2; a person without rows in the kind.</summary>
    Private Shared Sub Setup(ByVal usrNo As String, ByVal usrName As String, ByVal kind As String)
        ' Both categories have kind K, so they belong to none of the kinds the tests use. Only the
        ' person's rows in the given kind are removed.
        Sql("DELETE FROM cashSort WHERE csCode IN ('K1','K2'); INSERT INTO cashSort (csCode, csName, csKind) VALUES ('K1','設定類一','K'), ('K2','設定類二','K');" &
            "DELETE FROM cashRoster WHERE crCode IN ('K1','K2'); INSERT INTO cashRoster (crCode, crName) VALUES ('K1','設定戶一'), ('K2','設定戶二');" &
            "DELETE FROM cashKindUser WHERE cskKind=@k AND cskUser=@u", "@k", kind, "@u", usrName)
        AddPerson(usrNo, usrName, "K01", "設定課")
    End Sub

    ''' <summary>n filler rows "K填.." in the kind, of persons of that name.</summary>
    Private Shared Sub Fill(ByVal kind As String, ByVal n As Integer)
        Sql("DELETE FROM cashKindUser WHERE cskKind=@k AND cskUser LIKE 'K填%'", "@k", kind)
        For i As Integer = 1 To n
            ' The fillers all use K1 for both codes. Their zero-padded names, K填01 and so on, sort
            ' in number order, and each also gets a person row.
            Add(kind, "K填" & i.ToString("00"), "K1", "K1")
            AddPerson("K填" & i.ToString("00"), "K填" & i.ToString("00"), "K01", "設定課")
        Next
    End Sub

    Private Shared Sub Add(ByVal kind As String, ByVal user As String, ByVal cs As String, ByVal cr As String)
        Sql("INSERT INTO cashKindUser (cskKind, cskUser, csCode, crCode) VALUES (@k, @u, @cs, @cr)", "@k", kind, "@u", user, "@cs", cs, "@cr", cr)
    End Sub

    Private Shared Function KindRows(ByVal kind As String, Optional ByVal user As String = "%") As DataTable
        ' The default "%" matches every user through LIKE.
        Return Rows("SELECT cskUser, csCode, crCode FROM cashKindUser WHERE cskKind=@k AND cskUser LIKE @u", "@k", kind, "@u", user)
    End Function

    Private Shared Function Names(ByVal p As PageClient) As List(Of String)
        Return Regex.Matches(p.Html, "_lab_cskUser_\d+"">([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function Count(ByVal p As PageClient) As Integer
        ' The total comes from the grid's "共 N 筆資料" text.
        Return CInt(Regex.Match(p.Html, "共 (\d+) 筆資料").Groups(1).Value)
    End Function

    Private Shared Function Ticked(ByVal p As PageClient) As Integer
        Dim m As Match = Regex.Match(p.Html, "name=""grid_Main\$ctl(\d+)\$CheckBox1""[^>]*checked")
        ' The first data row is ctl02, so subtracting 2 gives a 0-based row index. For example,
        ' ctl05 gives 3, and no checked box gives -1.
        Return If(m.Success, CInt(m.Groups(1).Value) - 2, -1)
    End Function

    Private Shared Sub Tick(ByVal p As PageClient, ByVal i As Integer)
        ' This is the inverse of Ticked: row 3 gives ctl05.
        Dim box As String = "grid_Main$ctl" & (i + 2).ToString("00") & "$CheckBox1"
        p.Fields(box) = "on"
        p.Post(, box)
    End Sub

    ''' <summary>Posts the pager's "next" link, if any.</summary>
    Private Shared Function NextPage(ByVal p As PageClient) As Boolean
        Dim m As Match = Regex.Match(p.Html, "(grid_Main\$ctl\d+\$ctl01)&#39;,&#39;&#39;\)"">&gt;")
        If m.Success Then p.Post(, m.Groups(1).Value)
        Return m.Success
    End Function

    Private Shared Sub Find(ByVal p As PageClient, ByVal name As String)
        p.Fields("text_goto") = name
        p.Post(, "text_goto")
    End Sub

    Private Shared Sub Pick(ByVal p As PageClient, ByVal user As String, ByVal cs As String, ByVal cr As String)
        p.Fields("ddl_cskUser") = user : p.Fields("ddl_Sort") = cs : p.Fields("ddl_Roster") = cr
    End Sub

    Private Shared Sub AssertOrdered(ByVal l As List(Of String), ByVal sign As Integer)
        For i As Integer = 1 To l.Count - 1
            ' A sign of 1 checks ascending order and -1 descending, under a culture compare that
            ' ignores case. On failure the message lists the names.
            Assert.True(sign * CultureInfo.CurrentCulture.CompareInfo.Compare(l(i - 1), l(i), CompareOptions.IgnoreCase) <= 0, String.Join(",", l))
        Next
    End Sub

    <Fact>
    Public Sub BrowseSortPageSelect()
        Setup("KA", "K設定甲", "2")
        Fill("2", 11)
        Add("2", "K設定甲", "K2", "K1")
        Dim p As New PageClient("KA")
        p.Get("FrmSetKind.aspx?MenuID=CASH63")
        Assert.Equal(KindRows("2").Rows.Count, Count(p))
        Dim first As List(Of String) = Names(p)
        ' There are 12 rows, so a second page exists and shares no name with the first.
        Assert.True(NextPage(p))
        Assert.Empty(Names(p).Intersect(first))
        Assert.Equal(0, Ticked(p))
        ' ctl01$ctl00 is the header's sort link. A second post reverses the order, and the first
        ' row stays ticked.
        p.Post(, "grid_Main$ctl01$ctl00")
        AssertOrdered(Names(p), 1)
        p.Post(, "grid_Main$ctl01$ctl00")
        AssertOrdered(Names(p), -1)
        Assert.Equal(0, Ticked(p))
        p.Get("FrmSetKind.aspx?MenuID=CASH63")
        While Not Names(p).Contains("K設定甲")
            Assert.True(NextPage(p))
        End While
        Tick(p, Names(p).IndexOf("K設定甲"))
        ' Ticking a row loads its user, category and roster into the dropdowns.
        Assert.Equal({"K設定甲", "K2", "K1"}, {p.Fields("ddl_cskUser"), p.Fields("ddl_Sort"), p.Fields("ddl_Roster")})
        Assert.DoesNotMatch("name=""btn_edit""[^>]*disabled", p.Html)
    End Sub

    <Fact>
    Public Sub FindManager()
        Setup("KB", "K設定乙", "1")
        Add("1", "K設定乙", "K2", "K2")
        Dim p As New PageClient("KB")
        p.Get("FrmSetKind.aspx?MenuID=CASH62")
        Find(p, "K設定乙")
        ' Find ticks the row it finds.
        Assert.Equal("K設定乙", Names(p)(Ticked(p)))
        Assert.Equal({"K設定乙", "K2", "K2"}, {p.Fields("ddl_cskUser"), p.Fields("ddl_Sort"), p.Fields("ddl_Roster")})
        Find(p, "K無此人")
        Assert.Contains("未能找到該筆資料", p.Messages())
    End Sub

    <Fact>
    Public Sub AddAssignment()
        Setup("KC", "K設定丙", "0")
        Dim p As New PageClient("KC")
        p.Get("FrmSetKind.aspx?MenuID=CASH61")
        ' The same assignment is added twice. The second add fails, and exactly one row of K1 and
        ' K2 remains.
        For Each msg As String In {"已新增!", "新增失敗!"}
            p.Post("btn_new")
            Pick(p, "K設定丙", "K1", "K2")
            p.Post("btn_update")
            Assert.StartsWith(msg, p.Messages().Single())
        Next
        ' Skip(1) drops the user column, leaving the category and roster.
        Assert.Equal("K1K2", String.Concat(KindRows("0", "K設定丙").Rows(0).ItemArray.Skip(1)))
    End Sub

    <Fact>
    Public Sub EditAssignment()
        Setup("KD", "K設定丁", "0")
        Add("0", "K設定丁", "K1", "K1")
        Dim p As New PageClient("KD")
        p.Get("FrmSetKind.aspx?MenuID=CASH61")
        Find(p, "K設定丁")
        p.Post("btn_edit")
        Assert.Contains("<select name=""ddl_cskUser"" disabled=""disabled""", p.Html)    ' locked: a browser can't change it
        Pick(p, "K設定丁", "K2", "K2")
        p.Post("btn_update")
        Assert.Equal("已更新!", p.Messages().Single())
        Assert.Equal("K2K2", String.Concat(KindRows("0", "K設定丁").Rows(0).ItemArray.Skip(1)))
    End Sub

    ''' <summary>A row of a person who has left (not in the list) is not taken for another person's row.</summary>
    <Fact>
    Public Sub SelectRowOfPersonWhoLeft()
        Setup("KG", "K設定庚", "0")
        Add("0", "K設定庚", "K1", "K1")
        Dim p As New PageClient("KG")
        ' The stop date is set after the client signed in, so the person is no longer in the list.
        Sql("UPDATE basUser SET usrStopDate=GETDATE() WHERE usrNo='KG'")
        p.Get("FrmSetKind.aspx?MenuID=CASH61")
        Find(p, "K設定庚")
        Assert.Contains("Sorry, couldn't find", p.Html)
        Assert.Matches("name=""btn_delete""[^>]*disabled", p.Html)
    End Sub

    ''' <summary>A page opened without a menu row says so, in a response that declares its charset.</summary>
    <Fact>
    Public Sub NoMenuIsRefused()
        AddPerson("KH", "K設定辛", "K01", "設定課")
        Dim p As New PageClient("KH")
        p.Get("FrmSetKind.aspx")
        Assert.Equal("您沒有權限進入此單元。", p.Messages().Single())
        Assert.StartsWith("<meta charset=""utf-8"">", p.Html)
    End Sub

    ''' <summary>Deletes the only row of the last page (full-width name sorts last): the page before shows.</summary>
    <Fact>
    Public Sub DeleteAssignmentOnLastPage()
        Setup("KE", "Ｋ設定戊", "0")
        Fill("0", 0)
        Dim c As Integer = KindRows("0").Rows.Count
        ' The kind is padded to a multiple of ten rows, at least ten, so the added row sits alone
        ' on a last page. For example, 23 rows gives (10−3) mod 10 = 7 more, making 30.
        Fill("0", If(c < 10, 10 - c, (10 - c Mod 10) Mod 10))
        Add("0", "Ｋ設定戊", "K2", "K1")
        Dim p As New PageClient("KE")
        p.Get("FrmSetKind.aspx?MenuID=CASH61")
        ' Posts "next" until no pager link is left, which reaches the last page.
        While NextPage(p)
        End While
        Assert.Equal({"Ｋ設定戊"}, Names(p))
        Tick(p, 0)
        p.Post("btn_delete")
        Assert.Equal("已刪除", p.Messages().Single())
        Assert.Equal(0, KindRows("0", "Ｋ設定戊").Rows.Count)
        ' After the delete, the page before, with its ten rows, is shown.
        Assert.Equal(10, Names(p).Count)
    End Sub

    ''' <summary>CASH60 gives no kind: the chosen kind stays for sorting and is the kind saved.</summary>
    <Fact>
    Public Sub SwitchKind()
        Setup("KF", "K設定己", "2")
        Dim p As New PageClient("KF")
        p.Get("FrmSetKind.aspx?MenuID=CASH60")
        Assert.Equal({"0", "1", "2"}, p.Options("ddlKind"))
        p.Fields("ddlKind") = "2"
        ' The kind chosen here stays in effect through the sort postback, since the count still
        ' matches kind 2.
        p.Post(, "ddlKind")
        p.Post(, "grid_Main$ctl01$ctl00")
        Assert.Equal(KindRows("2").Rows.Count, Count(p))
        p.Post("btn_new")
        Pick(p, "K設定己", "K2", "K2")
        p.Post("btn_update")
        Assert.Equal("已新增!", p.Messages().Single())
        Assert.Equal(1, KindRows("2", "K設定己").Rows.Count)
        p.Get("FrmSetKind.aspx?MenuID=CASH62")
        ' CASH62 offers only kind 1.
        Assert.Equal({"1"}, p.Options("ddlKind"))
    End Sub

End Class
