Imports System.IO
Imports System.Web.SessionState
Imports ToolsFun

Public Class BaseLibTests

    <Fact>
    Public Sub DatesConvertBothWaysAndRejectBadDates()
        ' WDateToCDate subtracts 1911 from the year and keeps the rest, so 2024 becomes 113; a
        ' two-digit result gets no leading zero, as 2010 gives 99.
        Assert.Equal("113/05/01", DB.Base.BIZ.BaseBiz.WDateToCDate("2024/05/01"))
        Assert.Equal("99/12/31", DB.Base.BIZ.WDateToCDate(New Date(2010, 12, 31)))
        ' The HTML non-breaking-space marker that an empty grid cell carries counts as blank and
        ' converts to an empty string.
        Assert.Equal("", DB.Base.BIZ.BaseBiz.WDateToCDate("&nbsp;"))
        ' StrToDate goes the other way: it adds 1911 to the year and pads month and day, so
        ' 113/5/1 comes back as 2024/05/01.
        Assert.Equal("2024/05/01", WebDateFun.StrToDate("113/5/1"))
        Assert.Equal("2010/12/31", WebDateFun.StrToDate("99/12/31", 0))
        ' An impossible day such as the 30th of February gives Nothing rather than rolling into
        ' March, and so does text that is not a date.
        Assert.Null(WebDateFun.StrToDate("113/02/30"))
        Assert.Null(WebDateFun.StrToDate("abc"))
    End Sub

    <Fact>
    Public Sub EncodesMarkupButType0KeepsQuotes()
        ' With the default type, angle brackets, both quote kinds and the ampersand are all turned
        ' into entities.
        Assert.Equal("&lt;b&gt;&#39;x&#39; &amp; &quot;", InformationSecurityDefense.Defense_XSS.XSSHtmlEncode("<b>'x' & """))
        ' Type 0 leaves the quotes and the ampersand of a SQL fragment as typed and encodes only
        ' the angle brackets.
        Assert.Equal(" AND csmMemo LIKE '%a&b%' &lt;script&gt;", InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(" AND csmMemo LIKE '%a&b%' <script>", 0))
        Assert.Equal("", InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Nothing))
    End Sub

    <Fact>
    Public Sub NextNumberIsCountedWithinTheYear()
        ' Both years are cleared first, so year 201 starts with no rows and its first number is 1.
        LibSql.Exec("DELETE FROM cashIn WHERE cinYear IN (201, 202)", Nothing, Nothing, Nothing)
        Assert.Equal(1, MsDbFun.GetDbTableYearInc("cashIn", "cinYear", 201, "cinNo", 1))
        For Each r As Integer() In {New Integer() {201, 3}, New Integer() {201, 7}, New Integer() {202, 50}}
            LibSql.Exec("INSERT INTO cashIn (cinYear, cinNo) VALUES (@y, @n)", Nothing, Nothing, Nothing, "@y", r(0), "@n", r(1))
        Next
        ' With 3 and 7 stored for year 201, the result is the year's highest number plus one (7 +
        ' 1 = 8), not a count of its rows; 50, stored under year 202, is ignored.
        Assert.Equal(8, MsDbFun.GetDbTableYearInc("cashIn", "cinYear", 201, "cinNo", 1, False, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub MenuRowFoundAndNotFound()
        Dim sl As SortedList = DB.SystemData.DAT.GetMenuModeDT("CASH21")
        Assert.Equal("CASH21", sl("PK_MnuNo") & "")
        Assert.Equal("mod=4&csmKind=0", sl("mnuMode") & "")
        ' An unknown menu code still returns a list, and `& ""` turns its missing key into an
        ' empty string.
        Assert.Equal("", DB.SystemData.DAT.SysDataDT.GetMenuModeDT("NOSUCH", Nothing)("PK_MnuNo") & "")
    End Sub

    ' Under Mono, building an HttpRequest swaps the process's configuration system for the web one, which loses
    ' the test's connection string; so the web part runs in an AppDomain of its own.
    <Fact>
    Public Sub CheckSessionSendsVisitorWithoutUserToSignIn()
        ' The new domain reuses this domain's setup information, so it loads the same
        ' configuration file.
        Dim d As AppDomain = AppDomain.CreateDomain("web", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' These two values give the web runtime in the new domain an application root: virtual
        ' path "/" and the test's base folder.
        d.SetData(".appVPath", "/")
        d.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        ' DoCallBack cannot return a value, so the result travels back through SetData in the
        ' child domain and GetData here.
        d.DoCallBack(AddressOf CheckSessionInWeb)
        Dim r As String = d.GetData("r")
        AppDomain.Unload(d)
        ' The visitor without a user is redirected with 302 to the sign-in handler; the signed-in
        ' one keeps status 200 and gets no redirect location.
        Assert.Equal("302 /Portal/Login.ashx|200 |", r)
    End Sub

    Private Shared Sub CheckSessionInWeb()
        Dim r As String = ""
        For Each user As String In {Nothing, "王小明"}
            ' Each pass builds a new context and response, so the status and redirect of the first
            ' pass cannot carry into the second.
            Dim ctx As New HttpContext(New HttpRequest("FrmCashIn.aspx", "http://localhost/FrmCashIn.aspx", ""), New HttpResponse(New StringWriter()))
            SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer("t", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
            ' HttpContext.Current is set to this context so that code reading the current request
            ' and session sees the session filled in below.
            HttpContext.Current = ctx
            ctx.Session("Default_UserName") = user
            DB.LANROTORAct.DAT.BasicData.CheckSession(Nothing, ctx.Session("Default_UserName"), DB.LSBAct.DAT.UserLevelEnum.AppUser)
            r &= ctx.Response.StatusCode & " " & ctx.Response.RedirectLocation & "|"
        Next
        AppDomain.CurrentDomain.SetData("r", r)
    End Sub

End Class
