' Lists cash records for one approval step and saves the reviewer's pass or return decisions for
' each row. Page_Load reads the menu's mode string into strModFlag, strCsmKind, strAutoPass and
' strReject, and builds a SQL filter and a code list from them. It then loads the grid through
' BindGrid1Data, LoadGrid1Data and GetCashMain1DT, and PreRender binds the grid once.
' ItemDataBound sets each checkbox from the stored flags and keeps the original flag in its
' ToolTip. btn_Save compares that ToolTip with the posted checkbox and writes the changes in one
' transaction, then reloads the grid.
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Object
Imports DB.Cash.DAT
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.DbLoad

Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports DB.Base.BIZ
Imports DB.Cash.BIZ
Imports DB.BasicData.DAT

''' <summary>
''' A new page instance serves each request, so every field below is rebuilt by Page_Load before any
''' postback handler reads it.
''' </summary>
Public Class FrmCashVerifyList : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds rows from GetCashSortUserDT for strCsmKind and the login user name. In mode "5" its
    ''' csCode column becomes tmpUserList, and GetCreateUserData and GetSelDepData read its other
    ''' columns.
    ''' </summary>
    Private objCashKindDT As DataTable
    ''' <summary>
    ''' A comma-separated list of quoted codes, passed as parCsCode. It is "" in mode "2" and stays
    ''' Nothing for any other mode.
    ''' </summary>
    Private tmpUserList As String
    ''' <summary>
    ''' Set by BindGrid1Data so that DataGrid1.DataBind runs once, in PreRender, after every event
    ''' handler has changed the data source or paging.
    ''' </summary>
    Private BindFlag As Boolean = False
    ''' <summary>
    ''' The "mod" value from the menu mode. Only "2" and "5" are handled; any other value adds no
    ''' filter and leaves the rows untouched when binding and saving.
    ''' </summary>
    Private strModFlag As String
    ''' <summary>
    ''' Switches the page between approving ("0") and returning rows. It is compared in the SQL
    ''' filter and passed as the last argument of every update call.
    ''' </summary>
    Private strReject As String = "0"
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepNo As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo As String
    Private strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName As String
    Private strLoginUserNo As String
    Private strLoginDepName As String
    ''' <summary>
    ''' The year passed to GetCashMain1DT. A missing session value converts to 0.
    ''' </summary>
    Private intDefYear As Integer
    Private intDefMonth As Integer
    Private strCsmKind As String = "0"
    ''' <summary>
    ''' "1" lets accounting-reviewed rows be changed in mode "2" and adds the extra update calls
    ''' during save.
    ''' </summary>
    Private strAutoPass As String = "0"
    ''' <summary>
    ''' A SQL fragment built in Page_Load. Paging, page-size changes and the rebind after saving
    ''' reuse it so they show the same rows.
    ''' </summary>
    Private strWhereTxt As String = ""

    ''' <summary>
    ''' Runs on every request, postbacks included, and in this order: session check, menu rights,
    ''' mode parsing, visibility list, filter, load. On a postback the grid items are restored from
    ''' view state, so btn_Save reads the posted rows; Page_Load only resets DataSource here and
    ''' does not bind.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), UserLevelEnum.AppUser) ''檢查權限及連結是否開啟關閉

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")

        ' Convert.ToString turns a missing session entry into "" instead of Nothing.
        strDefDepNo = Convert.ToString(Session("Default_UnitNo"))
        strDefUserNo = Convert.ToString(Session("Default_UserNo"))
        strDefUserName = Convert.ToString(Session("Default_UserName"))
        strDefDepName = Convert.ToString(Session("Default_UnitName"))
        strDefRankNo = Convert.ToString(Session("Default_RankNo"))
        strDefTeamNo = Convert.ToString(Session("default_TeamNo"))
        strDefTeamName = Convert.ToString(Session("default_TeamName"))
        strLoginDepName = Convert.ToString(Session("Login_UnitName"))
        strLoginUserName = Convert.ToString(Session("Login_UserName"))
        strLoginDepNo = Convert.ToString(Session("Login_UnitNo"))
        strLoginUserNo = Convert.ToString(Session("Login_UserNo"))

        ' Without a MenuID the page shows the no-rights message and Response.End stops the
        ' request.
        Dim mnuNo As String = Request.QueryString("MenuID")
        If mnuNo <> vbNullString Then
            Dim sl_SystemRightList As SortedList = GetMenuModeDT(mnuNo)
            ' Appending "" treats a missing key as empty, so an unknown menu number also ends the
            ' request.
            If (sl_SystemRightList("PK_MnuNo") & "") = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            End If

            ' mnuMode holds "key=value" pairs joined by "&". For example,
            ' "mod=2&AutoPass=1&Reject=1" gives strModFlag "2", strAutoPass "1" and strReject "1".
            ' The keys mod, csmKind and AutoPass match in any letter case, but Reject must match
            ' exactly. A later duplicate key overwrites an earlier one. A matching key with no "="
            ' throws when index 1 is read.
            Dim strMode As String = sl_SystemRightList("mnuMode") & ""
            Dim intI As Integer
            Dim stmp As String()
            stmp = Split(strMode, "&")
            For intI = 0 To UBound(stmp)
                If LCase(Split(stmp(intI), "=")(0)) = "mod" Then
                    strModFlag = Split(stmp(intI), "=")(1)
                ElseIf LCase(Split(stmp(intI), "=")(0)) = LCase("csmKind") Then
                    strCsmKind = Split(stmp(intI), "=")(1)
                ElseIf LCase(Split(stmp(intI), "=")(0)) = LCase("AutoPass") Then
                    strAutoPass = Split(stmp(intI), "=")(1)
                ElseIf Split(stmp(intI), "=")(0) = "Reject" Then
                    strReject = Split(stmp(intI), "=")(1)
                End If

            Next

        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '取得使用者可以看見的其他人的清單
        objCashKindDT = DB.Cash.DAT.CtrlSet.GetCashSortUserDT(, strCsmKind, strLoginUserName)
        ' Mode "2" passes an empty code list, while mode "5" restricts the rows to the csCode
        ' values of objCashKindDT.
        If strModFlag = "2" Then
            tmpUserList = ""
        ElseIf strModFlag = "5" Then
            tmpUserList = GetCsCodeListData(objCashKindDT)
        End If

        ' The date is set only on the first load, so a date the user types survives the postback
        ' to btn_Save.
        If Not IsPostBack Then txt_PassDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(DateTime.Today.Date())

        ' The filter matches the pass flag of the current step against strReject, with NULL
        ' counted as '0'. With Reject=0 mode "2" lists rows whose csmPassFlag is '0'; with
        ' Reject=1 it lists rows already at '1'.
        If strModFlag = "2" Then
            strWhereTxt = " AND ISNULL(C1.csmPassFlag,'0')='" & strReject & "' "
        End If
        If strModFlag = "5" Then
            strWhereTxt = " AND ISNULL(C1.csmUnitPassFlag,'0')='" & strReject & "' "
        End If

        ' parWhereTxt is the seventh argument and parCsCode the tenth; every positional call in
        ' this class keeps that order.
        BindGrid1Data(0, , , 0, , , strWhereTxt, , , tmpUserList) '整理報帳單記錄
    End Sub

    ''' <summary>
    ''' Page events run PreRender after the postback handlers, so the grid binds to the last data
    ''' source set, including the reload that follows a save.
    ''' </summary>
    Private Sub FrmCashVerifyList_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

    End Sub
    '依所選定的使用者，產生反查條件
    Public Function GetCsCodeListData(ByVal objDT As DataTable) As String
        Dim strR As String = ""
        If objDT.Rows.Count > 0 Then
            For i As Integer = 0 To objDT.Rows.Count - 1
                strR = strR & "'" & objDT.Rows(i)("csCode") & "'" & ","
            Next

        End If

        If strR <> "" Then
            ' Each value is followed by a comma, so when strR is not empty it always ends in one,
            ' and this drops it.
            If Microsoft.VisualBasic.Right(strR, 1) = "," Then
                strR = Microsoft.VisualBasic.Mid(strR, 1, strR.Length - 1)
            End If
        Else
            strR = "''"
        End If

        Return strR
    End Function
    '依所選定的使用者，產生反查條件
    Public Function GetCreateUserData() As String
        Dim strR As String = ""
        If objCashKindDT.Rows.Count > 0 Then
            For i As Integer = 0 To objCashKindDT.Rows.Count - 1
                strR = strR & "'" & objCashKindDT.Rows(i)("csuUser") & "'" & ","

            Next
        End If

        If strR <> "" Then
            If Microsoft.VisualBasic.Right(strR, 1) = "," Then
                strR = Microsoft.VisualBasic.Mid(strR, 1, strR.Length - 1)
            End If
        Else
            strR = "''"
        End If

        Return strR
    End Function
    '依所選定的單位，產生反查條件
    Public Function GetSelDepData() As String
        Dim strR As String = ""
        If objCashKindDT.Rows.Count > 0 Then
            For i As Integer = 0 To objCashKindDT.Rows.Count - 1
                strR = strR & "'" & objCashKindDT.Rows(i)("可視單位") & "'" & ","

            Next
        End If

        If strR <> "" Then
            If Microsoft.VisualBasic.Right(strR, 1) = "," Then
                strR = Microsoft.VisualBasic.Mid(strR, 1, strR.Length - 1)
            End If
        Else
            strR = "''"
        End If

        Return strR
    End Function

    ''' <summary>
    ''' Loads the table, sets it as the data source and shows the total row count, not the count on
    ''' the page. It then flags PreRender to bind. The unit and month filters are always left blank
    ''' here.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        '宣告
        Dim objData As DataTable '資料來源

        objData = LoadGrid1Data(parCsmNo, parCsmSDate, parCsmEDate, parCsmCnt, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, , , parCreateUser, parCsCode)

        DataGrid1.DataSource = objData

        lab_Count.Text = CStr(objData.Rows.Count)
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Fetches rows for intDefYear and strCsmKind plus the given filters, then applies the page
    ''' size and clamps the page index. It does not bind, so callers rely on PreRender.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmUnitNo As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable

        '宣告
        Dim objData As DataTable '資料來源
        objData = GetCashMain1DT(intDefYear, strCsmKind, parCsmNo, parCsmSDate, parCsmEDate, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, parCsmUnitNo, parCsmMonth, parCreateUser, parCsCode) '取報帳單記錄

        DataGrid1.DataSource = objData

        ' Val reads the leading number after commas are removed. "1,000" gives 1000, and "abc" or
        ' "" gives 0, which becomes 20.
        If Val(Replace(TBPageQty.Text, ",", "")) <= 0 Then TBPageQty.Text = 20 '如為空，帶入20
        DataGrid1.PageSize = Val(Replace(TBPageQty.Text, ",", ""))
        ' This keeps the page index within the row count. For example, 45 rows at 20 per page
        ' allow an index of at most (45 - 1) \ 20 = 2.
        If DataGrid1.CurrentPageIndex > ((objData.Rows.Count - 1) \ DataGrid1.PageSize) Then DataGrid1.CurrentPageIndex = ((objData.Rows.Count - 1) \ DataGrid1.PageSize) '防止資料不足

        Return objData
    End Function

    ''' <summary>
    ''' Only data rows reach this block; header, footer and pager rows are skipped. Each checkbox
    ''' ToolTip keeps the flag value as it was loaded, and btn_Save compares it with Checked to find
    ''' changed rows.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
        e.Item.ItemType = ListItemType.SelectedItem Or _
        e.Item.ItemType = ListItemType.AlternatingItem Or _
        e.Item.ItemType = ListItemType.EditItem Then
            Dim CBdgSelect As CheckBox = CType(e.Item.FindControl("CBdgSelect"), CheckBox)
            Dim txt_RejectCause As TextBox = CType(e.Item.FindControl("txt_RejectCause"), TextBox)

            Dim tmpManFlag As String = CType(e.Item.FindControl("LBcsmPassFlag"), Label).Text
            Dim tmpUnitFlag As String = CType(e.Item.FindControl("LBcsmUnitPassFlag"), Label).Text
            Select Case strModFlag
                ' Unit mode shows the unit flag, locks the row once the supervisor flag is "1",
                ' and never lets a return reason be typed.
                Case "5" '單位
                    CBdgSelect.Checked = IIf(tmpUnitFlag = "1", True, False)
                    CBdgSelect.ToolTip = (tmpUnitFlag)
                    If tmpManFlag = "1" Then
                        CBdgSelect.Enabled = False
                    End If
                    txt_RejectCause.Enabled = False
                Case "2" '主管
                    Dim tmpCheckCode As String = CType(e.Item.FindControl("LBCreateUser"), Label).ToolTip '是否為會計審查過
                    ' Supervisor mode shows the supervisor flag. Rows marked "1" in the
                    ' LBCreateUser ToolTip are locked unless AutoPass is "1".
                    CBdgSelect.Checked = IIf(tmpManFlag = "1", True, False)
                    CBdgSelect.ToolTip = (tmpManFlag)
                    If tmpCheckCode = "1" Then '經過會計審查過
                        '確認會計的設定
                        If strAutoPass = "0" Then
                            CBdgSelect.Enabled = False
                        Else
                            CBdgSelect.Enabled = True
                        End If
                    Else
                        CBdgSelect.Enabled = True
                    End If

                    ' A return reason can be typed only when the page runs in return mode.
                    If strReject = "0" Then
                        txt_RejectCause.Enabled = False
                    Else
                        txt_RejectCause.Enabled = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Page_Load has already reloaded and set BindFlag. This reload reapplies the new page size and
    ''' the index clamp before PreRender binds.
    ''' </summary>
    Protected Sub TBPageQty_TextChanged(sender As Object, e As EventArgs) Handles TBPageQty.TextChanged

        LoadGrid1Data(, , , , , , strWhereTxt, , , , , tmpUserList) '整理報帳單記錄

    End Sub

    ''' <summary>
    ''' The index is set before reloading so that LoadGrid1Data clamps it against the current row
    ''' count.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        LoadGrid1Data(, , , , , , strWhereTxt, , , , , tmpUserList) '整理報帳單記錄

    End Sub

    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        ' A date that StrToDate cannot turn into text falls back to today, as does an empty box.
        Dim tmPassDate As String = Trim(txt_PassDate.Text)
        If tmPassDate <> "" Then tmPassDate = WebDateFun.StrToDate(tmPassDate) & ""
        If tmPassDate = "" Then tmPassDate = CStr(DateTime.Today.Date())


        ' One connection, command and transaction serve every row, so the whole page's updates
        ' commit or roll back together.
        Dim objConn As SqlConnection '連接
        objConn = NewConn()
        objConn.Open()
        Dim CMD As SqlCommand = objConn.CreateCommand
        CMD.CommandType = CommandType.Text
        Dim trans = objConn.BeginTransaction
        CMD.Connection = objConn
        CMD.Transaction = trans

        With DataGrid1
            Try
                ' DataGrid1.Items holds only the rows of the current page, so only those rows are
                ' saved.
                For i As Integer = 0 To .Items.Count - 1
                    '取出值
                    Dim tmpCsmNo As Integer = CType(CType(.Items(i).FindControl("lab_ItemNum"), Label).ToolTip, Integer) '取出itemNum資料
                    ' The batch year is read from the fourth cell by position. Reordering the
                    ' grid columns in the markup changes what is read here, and non-numeric text
                    ' throws and ends up in the catch below.
                    Dim tmpCsmYear As Integer = CType(.Items(i).Cells(3).Text, Integer) '取出年度

                    ' The ToolTip still holds the flag set in ItemDataBound, because the grid was
                    ' not rebound before this handler.
                    Dim tmpCheckStatus As CheckBox = CType(.Items(i).FindControl("CBdgSelect"), CheckBox) '取出是否打勾

                    Dim tmpCheckCode As String = CType(.Items(i).FindControl("LBCreateUser"), Label).ToolTip '取出是否為會計審查過
                    Dim tmpUnitFlag = CType(.Items(i).FindControl("LBcsmUnitPassFlag"), Label).Text
                    Dim tmpReject = CType(.Items(i).FindControl("txt_RejectCause"), TextBox).Text '退回原因
                    '更新
                    If strReject = "0" Then
                        Select Case strModFlag
                            Case "2" '主管
                                ' Only rows that went from "0" to checked are written; unchecking
                                ' a passed row does nothing in this mode. Inside this branch
                                ' Checked is True, so every IIf below yields "1".
                                If (tmpCheckStatus.ToolTip = "0" AndAlso tmpCheckStatus.Checked = True) Then '只有這一筆不相同才更新，否則不動作
                                    '確認要自動通過會計傳單位嗎
                                    If tmpCheckCode = "1" And tmpUnitFlag = "0" And strAutoPass = "1" Then '已審查的單子，如主管要改，則確認後，預設為待審查的
                                        DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, "0")
                                        DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, "0")
                                    End If
                                    '會計審查
                                    DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                "0",
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, "0")


                                    '會計審查印出筆數檔未通過
                                    DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                "0",
                                                                Nothing, Nothing, "", Nothing,
                                                                objConn, CMD, trans, "0")
                                End If
                            ' Unit mode does not check for a change: every row on the page is
                            ' written with its current checkbox state.
                            Case "5" '單位
                                '單位審查
                                DB.Cash.DAT.BaseFun.UpdateVerifyAccUnitPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing,
                                                                objConn, CMD, trans, "0")

                                '單位審查印出筆數檔未通過
                                DB.Cash.DAT.BaseFun.UpdateVerifyAccUnitPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                Nothing,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                objConn, CMD, trans, "0")
                        End Select
                    Else
                        'strReject<>0
                        Select Case strModFlag
                            Case "2" '主管
                                ' Only rows that went from "1" to unchecked are written, so each
                                ' IIf here yields "0". The typed reason goes to the detail call.
                                If tmpCheckStatus.ToolTip = "1" And tmpCheckStatus.Checked = False Then '只有這一筆不相同才更新，否則不動作，已審查的，可修改為退回
                                    '確認要自動通過會計傳單位嗎
                                    If tmpCheckCode = "1" And strAutoPass = "1" Then
                                        DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, strReject)
                                        DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, strReject)
                                    End If
                                    '會計審查
                                    DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                "0",
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                                objConn, CMD, trans, strReject)

                                    '會計審查印出筆數檔未通過
                                    DB.Cash.DAT.BaseFun.UpdateVerifyAccPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                "0",
                                                                Nothing, tmpReject, Nothing, Nothing,
                                                                objConn, CMD, trans, strReject)
                                End If

                            ' Same calls as the approve branch of unit mode, with strReject passed
                            ' last instead of "0".
                            Case "5" '單位
                                '單位審查
                                DB.Cash.DAT.BaseFun.UpdateVerifyAccUnitPassFlag(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                strLoginUserName, tmPassDate,
                                                                Nothing, Nothing,
                                                                objConn, CMD, trans, strReject)

                                '單位審查印出筆數檔未通過
                                DB.Cash.DAT.BaseFun.UpdateVerifyAccUnitPassFlag_Dtl1(
                                                                tmpCsmYear,
                                                                tmpCsmNo,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                Nothing,
                                                                CStr(IIf(tmpCheckStatus.Checked = True, "1", "0")),
                                                                objConn, CMD, trans, strReject)
                        End Select
                    End If

                Next

                ' The commit happens only after every row on the page has been written.
                trans.Commit()
                WebMsgFun.Show("已儲存!")
            Catch ex As Exception
                ' Any exception, such as a failed conversion of a row's ToolTip or cell text,
                ' undoes the writes of every row on the page.
                trans.Rollback()
                WebMsgFun.Show("儲存失敗!" & ex.Message.ToString)
            Finally
                ' The connection is closed whether the save committed or rolled back.
                objConn.Close()
            End Try
        End With

        ' The grid reloads after success or failure, and PreRender binds the stored flags so that
        ' the checkboxes and ToolTips match the database.
        BindGrid1Data(, , , , , , strWhereTxt, , , tmpUserList) '整理報帳單記錄
    End Sub
End Class
