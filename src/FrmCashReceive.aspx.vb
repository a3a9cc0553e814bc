Imports System.Data.SqlClient     '資料庫連結
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ToolsFun         '巡覽函式
Imports DB.LSBAct.DAT    '帳務相關資料存取/更新程式
Imports DB.SystemData.DAT    '系統資料存取程式
Imports InformationSecurityDefense   '資訊安全-黑名單
Partial Public Class FrmCashReceive
    Inherits System.Web.UI.Page

    '系統預設值模組變數(全域變數)
    Dim intDefYear As Integer      '系統年度
    Dim intDefMonth As Integer     '系統月份
    '資料繫結註記
    Dim BindFlag As Boolean = False      '資料繫結註記
    ''' <summary>
    ''' Filled from the "mod" entry of the menu mode string in Page_Load. Here it is only compared
    ''' with "2" and "5", to decide whether strShowCashPath is set.
    ''' </summary>
    Dim strModFlag As String         '程式執行模式
    ''' <summary>
    ''' Holds the csmNo of a record that BtnSave_Click has just inserted. PreRender reads 0
    ''' (Nothing) as unset, jumps to this record with MoveToCurrentData, then sets it back to 0.
    ''' Like every page field, it lasts for one request only.
    ''' </summary>
    Dim intAddNo As Integer          '資料新增註記
    ''' <summary>
    ''' Taken from the "UnitFilter" entry of the menu mode and passed unchanged to GetCashDtlDT
    ''' whenever LoadGrid2Data fetches detail lines.
    ''' </summary>
    Dim strUnitFilter As String      '可視單位篩選
    ''' <summary>
    ''' Cash kind rows for strCsmKind and the default user, reloaded on each request.
    ''' UpdateDeleteData runs Select on it to find the category code whose order number it removes.
    ''' </summary>
    Dim objCashKindDT As DataTable      '現金種類

    ''' <summary>
    ''' Read from the "csmKind" entry of the menu mode. It is passed to the cash queries, to the
    ''' client search script and to txt_csmKind.
    ''' </summary>
    Dim strCsmKind As String       'D:請示外出；0:零用金報帳；1:零用金領用；2:零用金還補；3:員工借支；4:員工還款
    '現金分類代碼清單(以引號括起、逗號分隔)
    Dim strCsCodeList As String
    ''' <summary>
    ''' Per-user category rows. GetCsCodeListData and GetCrCodeListData turn them into quoted code
    ''' lists.
    ''' </summary>
    Dim objDT_CashKindUser As DataTable ' 現金種類人員資料   
    '預設的使用者資料
    Dim strDefUserNo As String       '使用者帳號
    Dim strDefUserName As String     '使用者姓名
    Dim strDefDepNo As String        '使用者科室代碼
    Dim strDefDepName As String      '使用者科室名稱
    Dim strDefRankNo As String       '系統預設職等
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    ''' <summary>
    ''' The Login_* session values are kept apart from the Default_* ones. strLoginUserName filters
    ''' the roster list and is recorded as the user on insert and edit, while strDefUserName filters
    ''' the category and kind queries.
    ''' </summary>
    Dim strLoginDepNo As String        '使用者科室代碼
    Dim strLoginUserName As String     '使用者姓名
    Dim strLoginUserNo As String        '使用者帳號
    Dim strLoginDepName As String      '使用者科室名稱

    ''' <summary>
    ''' Working list of the detail lines chosen for the current record, rebuilt on every request.
    ''' InitComplete adds its columns. LoadGrid2Data appends stored lines without acvMoney, and
    ''' SaveGrid2Data appends the checked grid lines with acvMoney. BindGrid2Data, CheckAllInputData
    ''' and the update functions then read it.
    ''' </summary>
    Dim objGrid2DT As New DataTable

    '---------------------------------------------------
    Dim ReloadFlag As Boolean
    ''' <summary>
    ''' Set to True after a scan through txt_acmWordNum or after a failed validation in
    ''' BtnSave_Click. PreRender then leaves DataGrid2 as it was posted back instead of reloading
    ''' it, and DataGrid2_ItemDataBound copies checkedFlag into the checkboxes.
    ''' </summary>
    Dim FromScanFlag As Boolean = False
    Dim checkedCnt As Integer
    ''' <summary>
    ''' True when strCsmKind has at least one cash category row. Page_Load sets it and LoadGrid2Data
    ''' passes it to GetCashDtlDT.
    ''' </summary>
    Dim SortFlag As Boolean = False

    ''' <summary>
    ''' Empty unless strCsmKind is "0" and strModFlag is neither "2" nor "5".
    ''' </summary>
    Public strShowCashPath As String   '零用金概況頁面(會計狀態才顯示)

    ''' <summary>
    ''' InitComplete comes before Load and before any postback handler. So objGrid2DT already has
    ''' its columns when LoadGrid2Data, SaveGrid2Data or the dropdown handlers add rows. Columns
    ''' added by name alone are String columns, which is why every reader wraps the values in Val.
    ''' </summary>
    Private Sub FrmCashReceive_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete

        objGrid2DT.Columns.Add("acmYear")
        objGrid2DT.Columns.Add("acmNo")
        objGrid2DT.Columns.Add("acvNo")
        objGrid2DT.Columns.Add("acmNo1")
        objGrid2DT.Columns.Add("acvNo1")
        objGrid2DT.Columns.Add("acmNo2")
        objGrid2DT.Columns.Add("acvNo2")
        objGrid2DT.Columns.Add("acpPayYear")
        objGrid2DT.Columns.Add("acpPayNo")
        objGrid2DT.Columns.Add("acvSubNo")
        objGrid2DT.Columns.Add("acvMoney")
        objGrid2DT.Columns.Add("acmNoPrv")
    End Sub

    ''' <summary>
    ''' Page fields do not survive a postback, so every request reloads the session values, the menu
    ''' mode and the cash kind tables before any event handler or PreRender uses them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim mParMenuId As String
        Dim objModeDs As Collections.SortedList
        Dim objMode() As String
        Dim intLoop As Integer


        Dim objDT_KindSort As DataTable
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), UserLevelEnum.AppUser)
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")

        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        '取出作業模式參數
        mParMenuId = Request.QueryString("MenuID")
        ' A missing MenuID, or a menu that returns no PK_MnuNo, shows the message and ends the
        ' response at once. No control on the page is bound in that case.
        If mParMenuId <> Nothing Then
            objModeDs = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(mParMenuId)  '取出模組名稱
            If objModeDs("PK_MnuNo") & "" = "" Then '沒有權限進入
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' The mode string is split on "&" and then on "=". For example,
                ' "mod=1&UnitFilter=A&csmKind=0" gives strModFlag "1", strUnitFilter "A" and
                ' strCsmKind "0".
                objMode = Split(objModeDs("mnuMode") & "", "&")
                For intLoop = 0 To UBound(objMode)
                    ' Only the "mod" key is matched without regard to case; "UnitFilter" and
                    ' "csmKind" must match exactly. If a key appears twice, the later entry
                    ' overwrites the earlier one.
                    If LCase(Split(objMode(intLoop), "=")(0)) = "mod" Then
                        strModFlag = Split(objMode(intLoop), "=")(1)
                    ElseIf Split(objMode(intLoop), "=")(0) = "UnitFilter" Then
                        strUnitFilter = Split(objMode(intLoop), "=")(1)
                    ElseIf Split(objMode(intLoop), "=")(0) = "csmKind" Then
                        strCsmKind = Split(objMode(intLoop), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' The search image button opens the client-side OpenSearchMore dialog with the current
        ' cash kind and does not post back.
        ibtnSearchAcmWordNum.Attributes.Add("onclick", "OpenSearchMore('" & strCsmKind & "');")
        If strCsmKind = "0" And strModFlag <> "2" And strModFlag <> "5" Then '會計的狀態
            strShowCashPath = "FrmShowCash.aspx"
        Else
            strShowCashPath = ""
        End If
        txt_csmKind.Text = strCsmKind
        objCashKindDT = DB.Cash.DAT.CashKind.GetCashKindDT(strCsmKind, Nothing, strDefUserName) '取出現金種類資料表
        objDT_CashKindUser = DB.Cash.DAT.CtrlSet.GetCashKindUserDT(strCsmKind, strDefUserName) ' 現金種類人員資料
        objDT_KindSort = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind) '現金種類分類資料表
        ' When the kind has categories, strCsCodeList becomes the user's quoted codes, or "''" if
        ' the user has none. Otherwise it is "". The bind helpers pass a user name only when this
        ' list is non-empty.
        If objDT_KindSort.Rows.Count > 0 Then
            SortFlag = True
            strCsCodeList = GetCsCodeListData() '取得現金種類分類人員資料
        Else
            SortFlag = False
            strCsCodeList = ""
        End If

        '按第一下進入畫面
        If IsPostBack = False Then

            '設定初始資料
            DDLSortMonth.SelectedIndex = intDefMonth
            ' The delete button asks twice. The second prompt appears only if the first is
            ' accepted, and returning false cancels the postback.
            BtnDelete.Attributes.Add("onclick", _
            "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            ' The order matters. BindGrid1Data reads ddl_Sort.SelectedValue, and BindDDLRosterData
            ' reads ddl_SortList.SelectedValue, so both lists must be bound first.
            BindDDLSortData()   '繫結現金分類
            BindDDLSortListData()
            BindDDLRosterData()
            BtnSaveStatus()
            BindGrid1Data()     '繫結資料
        End If
    End Sub

    '繫結現金分類資料
    Sub BindDDLSortData()
        ' Fills the browse-mode category filter. The query is narrowed to strDefUserName only when
        ' strCsCodeList is non-empty.
        ddl_Sort.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, If(strCsCodeList = "", "", strDefUserName))
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        ' The "..." item has an empty value, so choosing it makes BindGrid1Data filter by the
        ' whole of strCsCodeList. With a single category, no such item is added and that category
        ' is always the filter.
        If ddl_Sort.Items.Count > 1 Then   '新增---
            ToolsFun.WebDDListFun.AddItem(ddl_Sort.Items, "", "...", 0)
        End If
    End Sub

    Sub BindDDLSortListData()
        ' Category list used to choose the category of the record being added. Unlike ddl_Sort, it
        ' gets no "..." item, so it always holds a real code.
        ddl_SortList.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, If(strCsCodeList = "", "", strDefUserName))
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()
    End Sub

    Sub BindDDLRosterData()
        ' The roster list depends on the category selected in ddl_SortList, so it must be rebound
        ' every time that selection changes. Here the user name passed is strLoginUserName.
        ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashCrDT(strCsmKind, If(strCsCodeList = "", "", strLoginUserName), , , , , , , ddl_SortList.SelectedValue)
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()
    End Sub
    '------------------------
    Sub BindDDLControlData()
        ' Binds ddl_Sort, ddl_SortList and ddl_cashRoster in one pass. Here the roster is filtered
        ' by strDefUserName rather than the login name.
        ddl_Sort.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, If(strCsCodeList = "", "", strDefUserName))
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        '------------------
        ddl_SortList.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, If(strCsCodeList = "", "", strDefUserName))
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()

        ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashCrDT(strCsmKind, If(strCsCodeList = "", "", strDefUserName), , , , , , , ddl_SortList.SelectedValue)
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()

        If ddl_Sort.Items.Count > 1 Then   '新增---
            ToolsFun.WebDDListFun.AddItem(ddl_Sort.Items, "", "...", 0)
        End If


    End Sub

    ''' <summary>
    ''' Joins the csCode of each user category row into a quoted, comma-separated list. For example,
    ''' rows "A01" and "B02" give "'A01','B02'", and no rows give "''", which matches no code.
    ''' </summary>
    Function GetCsCodeListData() As String
        Dim intLoop As Integer
        Dim strReturn As String

        strReturn = ""
        If objDT_CashKindUser.Rows.Count > 0 Then '現金種類人員資料
            For intLoop = 0 To objDT_CashKindUser.Rows.Count - 1
                strReturn = strReturn & "'" & objDT_CashKindUser.Rows(intLoop)("csCode") & "" & "'" & ","
            Next
        End If
        ' Each pass of the loop appends a trailing comma, so the last character is removed. For
        ' example, "'A01','B02'," becomes "'A01','B02'".
        If strReturn <> "" Then   '處理最後面的 , 號
            If Right(strReturn, 1) = "," Then
                strReturn = Mid(strReturn, 1, strReturn.Length - 1)
            End If
        Else
            strReturn = "''"
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Builds the same quoted list as GetCsCodeListData, but from the crCode column.
    ''' </summary>
    Function GetCrCodeListData() As String
        Dim intLoop As Integer
        Dim strReturn As String

        strReturn = ""
        If objDT_CashKindUser.Rows.Count > 0 Then '現金種類人員資料
            For intLoop = 0 To objDT_CashKindUser.Rows.Count - 1
                strReturn = strReturn & "'" & objDT_CashKindUser.Rows(intLoop)("crCode") & "" & "'" & ","
            Next
        End If
        If strReturn <> "" Then   '處理最後面的 , 號
            If Right(strReturn, 1) = "," Then
                strReturn = Mid(strReturn, 1, strReturn.Length - 1)
            End If
        Else
            strReturn = "''"
        End If

        Return strReturn
    End Function
    '-----------------

    Function GetSelDepData() As String
        ' Builds the same quoted list from the 可視單位 column of objCashKindDT. No rows give "''".
        Dim intLoop As Integer
        Dim strReturn As String

        strReturn = ""
        If objCashKindDT.Rows.Count > 0 Then
            For intLoop = 0 To objCashKindDT.Rows.Count - 1
                strReturn = strReturn & "'" & objCashKindDT.Rows(intLoop)("可視單位") & "" & "'" & ","
            Next
        End If
        If strReturn <> "" Then   '處理最後面的 , 號
            If Right(strReturn, 1) = "," Then
                strReturn = Mid(strReturn, 1, strReturn.Length - 1)
            End If
        Else
            strReturn = "''"
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' All Grid1 and Grid2 display work happens here, after the event handlers have set
    ''' strWorkStatus. The branch is chosen by that status: "search"; any other value except add and
    ''' edit (for example "", save, cancel, Delete, Print); or add/edit.
    ''' </summary>
    Private Sub FrmCashReceive_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'Grid 1的額外處理

        If BindFlag = True Then
            ' BindGrid1Data only assigns the data source. Binding here, once per request, means
            ' that page and selection changes made by handlers after that call still take effect.
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' Search branch: it clamps the selection, marks the row with "V", and loads both the
        ' header and the Grid2 lines of the selected row.
        If ViewState("strWorkStatus") = "search" Then ' 查詢
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then

                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"  '標註點過的資料
                ' The LBSort tooltip must hold at least two comma-separated parts. For example,
                ' "A01,R03" sends "'A01'" to GetCurrentData and "R03" to LoadGrid2Data.
                GetCurrentData(CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer), parCsCode:="'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                LoadGrid2Data(intDefYear, CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer), "1", CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))

            End If
        ElseIf ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then ' 儲存
            ' Reload branch, used after save, cancel, delete, print, paging and dropdown changes.
            ' It shows the selected record, or a newly added one, in read-only status "1".
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' Nothing on an Integer is 0, so this is true only when BtnSave_Click has just
                ' added a record. MoveToCurrentData then switches month, page and row to that
                ' record.
                If intAddNo <> Nothing Then
                    MoveToCurrentData(intAddNo, parCsCode:=strCsCodeList)
                    intAddNo = Nothing
                Else
                    GetCurrentData(CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer), parCsCode:="'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                End If
                LoadGrid2Data(intDefYear, CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer), "1", CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                ' With no rows left, the header fields and the detail grid are emptied.
                TxtClear()
                DataGrid2.DataSource = ""
                DataGrid2.DataBind()
            End If
            ' Resetting the status to "" makes the next ordinary postback take this reload branch
            ' again.
            ViewState("strWorkStatus") = ""
        Else
            ' Add/edit branch. The selection is clamped and marked as in the other branches, but
            ' Grid2 is reloaded only when the posted checkboxes do not need to be kept.
            If DataGrid1.Items.Count > 0 Then '新增與編輯時
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                If ViewState("strWorkStatus") = "edit" Then '編輯時
                    ' In edit mode, status 3 reloads the record's own lines together with those
                    ' that can still be chosen.
                    If Not FromScanFlag Then
                        LoadGrid2Data(intDefYear, CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer), 3, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))
                    End If
                Else    '新增時
                    If Not FromScanFlag Then
                        ' In add mode, status 2 lists the lines open to the chosen roster entry,
                        ' so a new record starts from that list.
                        LoadGrid2Data(intDefYear, Nothing, 2, ddl_cashRoster.SelectedValue)
                    End If
                End If
            Else
                '沒有資料可以編輯時
                If ViewState("strWorkStatus") = "edit" Then '編輯時
                    If Not FromScanFlag Then
                        DataGrid2.DataSource = ""
                        DataGrid2.DataBind()
                    End If
                Else    '新增時
                    If Not FromScanFlag Then
                        LoadGrid2Data(intDefYear, Nothing, 2, ddl_cashRoster.SelectedValue)
                    End If
                End If
            End If

        End If
    End Sub
    '-----------------
    Private Sub BtnAddStatus()
        ' Puts the page into entry mode. Navigation, search, print and filter controls are locked,
        ' and the date, memo, scan and reload controls are opened.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        TBCsmDate.Enabled = True
        TBMemo.Enabled = True
        DDLSortMonth.Enabled = False
        ddl_PaymentKind.Enabled = False
        BtnPhrase.Disabled = False
        ' When editing, the record keeps its category and roster. These two lists are opened only
        ' for a new record.
        If ViewState("strWorkStatus") <> "edit" Then
            ddl_cashRoster.Enabled = True
            ddl_SortList.Enabled = True
        Else
            ddl_cashRoster.Enabled = False
            ddl_SortList.Enabled = False
        End If
        txt_acmWordNum.Enabled = True
        ddl_Sort.Enabled = False

        ibtn_FromScan.Disabled = False
        btn_Reload.Enabled = True
        ' Saves the page and row so that DataGrid1_SelectedIndexChanged can snap back to them
        ' while entry is in progress.
        GetCurrentIndex()

    End Sub

    Private Sub BtnSaveStatus()
        ' Browse mode is the reverse of BtnAddStatus. It also clears txt_acmWordNum, so a new scan
        ' always starts from an empty box.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        TBCsmDate.Enabled = False
        TBMemo.Enabled = False
        DDLSortMonth.Enabled = True
        ddl_PaymentKind.Enabled = True
        BtnPhrase.Disabled = True


        ddl_cashRoster.Enabled = False
        ddl_Sort.Enabled = True
        ddl_SortList.Enabled = False
        txt_acmWordNum.Enabled = False
        txt_acmWordNum.Text = ""
        ibtn_FromScan.Disabled = True
        btn_Reload.Enabled = False
    End Sub

    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' Passing True fills in today's date, formatted yyyy/MM/dd and converted by WDateToCDate.
        ' The default False leaves the date blank.
        If parReSetFlag = True Then
            TBCsmDate.Text =
                    DB.Base.BIZ.BaseBiz.WDateToCDate(Format(System.DateTime.Today.Date, "yyyy/MM/dd"))
        Else
            TBCsmDate.Text = ""
        End If
        TBCsmYear.Text = intDefYear
        TBCsmNo.Text = ""
        TBCsmNo.ToolTip = ""
        TBCsmCnt.Text = 0
        TBCsmMoney.Text = 0
        TBMemo.Text = ""

        ' The sort list is cleared first, because BindDDLRosterData uses its selection. The roster
        ' is then rebound and cleared.
        ddl_SortList.SelectedIndex = -1
        BindDDLRosterData()
        ddl_cashRoster.SelectedIndex = -1
        txt_acmWordNum.Text = ""
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' The status is set first, because DisableGrid1LinkBtn and BtnAddStatus read it.
        ViewState("strWorkStatus") = "add"  ' 新增
        '給初始值
        TxtClear(True)
        ' Reserves the next csmNo for intDefYear from CashMain. The ToolTip holds the key that the
        ' update functions use, while Text only shows it.
        TBCsmNo.ToolTip = MsDbFun.GetDbTableYearInc("CashMain", "csmYear", intDefYear, "csmNo", 1)
        TBCsmNo.Text = TBCsmNo.ToolTip
        GetCurrentIndex()
        DisableGrid1LinkBtn()   '關閉表單連結
        BtnAddStatus()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        DisableGrid1LinkBtn()   '關閉表單連結
        If DataGrid1.Items.Count > 0 Then
            ' An index outside the current page's items counts as no selection.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                ViewState("strWorkStatus") = "edit"  ' 編輯
                BtnAddStatus()
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" sends PreRender into the reload branch. That branch reloads the selected record
        ' and, since FromScanFlag is cleared, its saved Grid2 lines.
        ViewState("strWorkStatus") = "cancel"  ' 取消
        FromScanFlag = False
        DisableGrid1LinkBtn()   '關閉表單連結
        BindGrid1Data()
        BtnSaveStatus()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim FailKey As String
        ' A count of 0 means no detail line is chosen, so nothing is written.
        If Val(TBCsmCnt.Text) = 0 Then
            ToolsFun.WebMsgFun.Show("您尚未選取任何欲支領的資料!")
            Exit Sub
        End If
        ' The checked lines must be copied into objGrid2DT before CheckAllInputData totals them
        ' and the update functions write them.
        Call SaveGrid2Data()
        DisableGrid1LinkBtn()   '關閉表單連結
        FailKey = CheckAllInputData()
        ' CheckAllInputData returns "OK" or the message text. On "OK", a returned "N" from an
        ' update leaves the status at add or edit, so the user can try again.
        If FailKey = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then  ' 編輯
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf ViewState("strWorkStatus") = "add" Then '新增
                If UpdateAddData() = "N" Then Exit Sub
                ' Remembers the new number and resets Grid1 to page 0, row -1. PreRender then
                ' finds the record through MoveToCurrentData.
                intAddNo = TBCsmNo.ToolTip
                ClearGrid1Index()
            End If

            ' "save" sends PreRender into the reload branch, which shows the stored record
            ' read-only.
            ViewState("strWorkStatus") = "save"

            FromScanFlag = False

            BindGrid1Data()
            BtnSaveStatus()
        Else
            FromScanFlag = True     'the lines stay as the user left them
            ToolsFun.WebMsgFun.Show(FailKey)
        End If
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            ViewState("strWorkStatus") = "Delete"
            UpdateDeleteData()
            ' Deleting the only row of a page that is not the first moves back one page. For
            ' example, page index 2 with one item becomes 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then DataGrid1.CurrentPageIndex -= 1
            BindGrid1Data()
            ' The status is reset before PreRender, so the reload branch shows whatever row is now
            ' selected.
            ViewState("strWorkStatus") = ""
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
    End Sub
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' PreRender treats "Print" like any other non-entry status and reloads the selected
        ' record.
        ViewState("strWorkStatus") = "Print"
    End Sub

    ''' <summary>
    ''' Month "0" means no month filter. An empty category means all of strCsCodeList; any other
    ''' category is passed as one quoted code, for example "'A01'".
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parCsmNo As Integer = Nothing, Optional ByVal parCsmDate As String = Nothing, _
                              Optional ByVal parCsmCnt As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        '依月份及分類取資料
        Dim objgrid1dt As DataTable = LoadGrid1Data( _
                 parCsmNo, parCsmDate, parCsmCnt, parSelectTxt, parWhereTxt, parOrderTxt, , If(InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLSortMonth.SelectedValue) = "0", "", InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLSortMonth.SelectedValue)), , , If(InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(ddl_Sort.SelectedValue) = "", strCsCodeList, "'" & InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(ddl_Sort.SelectedValue) & "'"), strCsmKind)
        DataGrid1.DataSource = objgrid1dt
        '繫結標記設為真，表示下次 PreRender時，會再作一次
        BindFlag = True
    End Sub
#Region "Grid1"
    ''' <summary>
    ''' Every query is limited to intDefYear. Only the arguments listed in the GetCashMainDT call
    ''' reach the query.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = Nothing, _
                        Optional ByVal parCsmDate As String = Nothing, _
                        Optional ByVal parCsmCnt As Integer = Nothing, _
                        Optional ByVal parCsmMemo As String = Nothing, _
                        Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                        Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, _
                        Optional ByVal parCreateUser As String = Nothing, Optional ByVal parUnitNo As String = Nothing, _
                        Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As DataTable
        '製作搜尋當年
        Return DB.Cash.DAT.ActCashDT.GetCashMainDT(intDefYear, parCsmNo, parCsmDate, parSelectTxt, parWhereTxt, parOrderTxt, parCsmMonth, parCreateUser, parUnitNo, parCsCode, parCsmKind)
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' Makes the pager cell span nine columns of the grid.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Cell 3 holds the record date. It is HTML-encoded and then converted with
            ' WDateToCDate for display.
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(e.Item.Cells(3).Text)) '這邊formatstring和語系有關
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        '在新增、編輯、查詢狀況時，只能選最後一筆(因為有分頁，取消動作仍可選分頁)
        If ViewState("strWorkStatus") = "add" Or _
            ViewState("strWorkStatus") = "edit" Or _
            ViewState("strWorkStatus") = "search" Then
            ' During add, edit or search, a click on another row is undone by restoring the row
            ' saved by GetCurrentIndex.
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
        '顯示選擇後的載入資料
        '不要重load，已在PreRender處理了
        '但選新增或編輯的資料時再處理是否顯示
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' During entry, paging is ignored, so the record being edited stays on the page shown.
        If ViewState("strWorkStatus") <> "add" AndAlso _
        ViewState("strWorkStatus") <> "edit" AndAlso _
        ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data()
        End If
    End Sub

    '保留 Grid 1 的位置
    Private Sub GetCurrentIndex()
        ' Saved in ViewState so the values survive the postbacks made during entry.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '重設Grid 1 的位置
    Private Sub ClearGrid1Index()
        ' Page 0, row -1. CheckGrid1IndexValide later turns row -1 into row 0.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub DisableGrid1LinkBtn()
        Dim intLoop As Integer
        With DataGrid1
            ' Each row's first cell must hold a LinkButton as its first control. The links are
            ' enabled only outside add, edit and search.
            For intLoop = 0 To .Items.Count - 1
                If ViewState("strWorkStatus") <> "add" AndAlso _
                   ViewState("strWorkStatus") <> "edit" AndAlso _
                   ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intLoop).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intLoop).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    Private Sub CheckGrid1IndexValide()
        With DataGrid1
            ' Keeps SelectedIndex inside the current page's items. For example, with 5 items, 7
            ' becomes 4 and -1 becomes 0. Callers run this only when items exist.
            If .SelectedIndex > .Items.Count - 1 Then
                .SelectedIndex = .Items.Count - 1
            ElseIf .SelectedIndex < 0 Then
                .SelectedIndex = 0
            End If
        End With
    End Sub

    Private Sub GetCurrentData(Optional ByVal parCsmNo As Integer = Nothing, _
                               Optional ByVal parCsmDate As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional ByVal parCsCode As String = Nothing)
        Dim objgrid1dt As DataTable

        ' Looks up the record by number, category and the selected month. The first row found
        ' fills the header; if there is none, the fields are left as they were.
        objgrid1dt = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, Nothing, Nothing, parWhereTxt, parOrderTxt, DDLSortMonth.SelectedValue, Nothing, Nothing, parCsCode, strCsmKind)
        With objgrid1dt
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            ' The table is only read here, so it is disposed once the fields are filled.
            .Dispose()
        End With
    End Sub

    Private Sub MoveToCurrentData(Optional ByVal parCsmNo As Integer = Nothing, _
                               Optional ByVal parCsmDate As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional ByVal parCsCode As String = Nothing)

        Dim intLoop As Integer
        '先取得該筆資料所在的月份
        Dim objgrid1dt As DataTable
        ' The first query leaves out the month, so that the record's own month (MTH) can be found.
        objgrid1dt = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, Nothing, Nothing, parWhereTxt, parOrderTxt, , Nothing, Nothing, parCsCode, strCsmKind)
        '依月份取資料
        If objgrid1dt.Rows.Count > 0 Then
            Dim intMonth As Integer = Val(objgrid1dt.Rows(0)("MTH") & "")
            ' A month of 0 or an empty month leaves the month filter as it is.
            If intMonth > 0 Then DDLSortMonth.SelectedValue = intMonth
            ' The second query lists that whole month without a number filter, so that the
            ' record's position in the list can be found.
            objgrid1dt = LoadGrid1Data(Nothing, parCsmDate, Nothing, Nothing, Nothing, parWhereTxt, parOrderTxt, InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLSortMonth.SelectedValue), , , parCsCode, strCsmKind)
        End If
        With objgrid1dt

            If .Rows.Count > 0 Then
                For intLoop = 0 To .Rows.Count - 1
                    If parCsmNo > 0 Then
                        If .Rows(intLoop)("csmYear") = intDefYear And .Rows(intLoop)("csmNo") = parCsmNo Then
                            DataGrid1.DataSource = objgrid1dt
                            ' The row position is split into page and index. For example, with
                            ' PageSize 10, position 23 gives page 2, row 3.
                            DataGrid1.SelectedIndex = intLoop Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intLoop \ DataGrid1.PageSize

                            DataGrid1.DataBind()

                            ShowGridSelectData(.Rows(intLoop))
                            Exit For
                        End If
                    End If
                    ' This is reached only when the last row does not match, since a match ends
                    ' the loop. A parCsmNo of 0 never matches, so it always shows the message.
                    If intLoop = .Rows.Count - 1 Then
                        ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
            .Dispose()

        End With
    End Sub

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' The ToolTip holds the key used by the update functions. The money is shown with
        ' thousands separators, for example 12345 becomes "12,345".
        TBCsmYear.Text = parRow("csmYear")
        TBCsmNo.Text = parRow("csmNo")
        TBCsmNo.ToolTip = parRow("csmNo")
        TBCsmCnt.Text = Val(parRow("csmCnt") & "")
        TBCsmMoney.Text = Format(Val(parRow("csmMoney") & ""), "#,0")
        TBCsmDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("csmSDate") & "")
        TBMemo.Text = parRow("csmMemo") & ""
        Try
            ' Setting SelectedValue to a value that is not in the list throws. In that case the
            ' list falls back to no selection.
            ddl_SortList.SelectedValue = parRow("csCode") & ""
        Catch ex As Exception
            ddl_SortList.SelectedIndex = -1
        End Try
        ' The roster list depends on the category just selected, so it is rebound before the
        ' roster value is set.
        BindDDLRosterData()
        Try
            ddl_cashRoster.SelectedValue = parRow("crCode") & ""
        Catch ex As Exception
            ddl_cashRoster.SelectedIndex = -1
        End Try
    End Sub
#End Region

    Private Function CheckAllInputData()
        Dim strMessage As String

        '檢查日期
        If Trim(TBCsmDate.Text) <> "" Then
            ' An empty date passes. Only text that StrToDate cannot parse produces the message.
            If ToolsFun.WebDateFun.StrToDate(TBCsmDate.Text) Is Nothing Then
                If strMessage <> "" Then
                    strMessage = strMessage + _
                    vbCrLf + "請示日期日期格式錯誤。"
                Else
                    strMessage = "請示日期日期格式錯誤。"
                End If
            End If
        End If

        Dim intLoop As Integer
        Dim dblSubMoney As Double
        dblSubMoney = 0
        ' Totals are recalculated from objGrid2DT, not from the grid. For example, lines of 1,200
        ' and 300 give a money of "1500" and a count of 2.
        For intLoop = 0 To objGrid2DT.Rows.Count - 1
            dblSubMoney = dblSubMoney + Val(objGrid2DT.Rows(intLoop)("acvMoney") & "")
        Next intLoop
        TBCsmMoney.Text = CType(dblSubMoney, String)
        TBCsmCnt.Text = objGrid2DT.Rows.Count
        ' "OK" is the only success value that BtnSave_Click checks for.
        If strMessage = "" Then
            strMessage = "OK"
        End If

        Return (strMessage)
    End Function

    '刪除資料
    Private Function UpdateDeleteData() As String
        Dim mySqlConn As SqlClient.SqlConnection
        Dim myCmd As SqlClient.SqlCommand
        Dim myTrans As SqlClient.SqlTransaction


        ' The header and detail deletes share one transaction. If the code fails before Commit,
        ' closing the connection in Finally rolls the transaction back.
        mySqlConn = MsDbFun.NewConn()
        mySqlConn.Open()
        myCmd = mySqlConn.CreateCommand
        myCmd.CommandType = CommandType.Text
        myTrans = mySqlConn.BeginTransaction
        myCmd.Connection = mySqlConn
        myCmd.Transaction = myTrans

        Try
            '刪除主檔
            DB.Cash.DAT.BaseCash.DeleteCashMainData(intDefYear, TBCsmNo.ToolTip, , , , , , , , , , , , , , myCmd, myTrans)
            DB.Cash.DAT.BaseCash.DeleteCashDtlData(intDefYear, TBCsmNo.ToolTip, , , , , , , , , , , myCmd, myTrans)
            Dim matchingRows() As DataRow
            ' The roster, kind, user and category selections pick the category code whose order
            ' number is removed. If no row matches, SortCode stays "".
            matchingRows = objCashKindDT.Select(" crCode='" & ddl_cashRoster.SelectedValue & "' AND cskKind='" & strCsmKind & "' AND cskUser='" & strDefUserName & "' AND csCode='" & ddl_SortList.SelectedValue & "'")
            Dim SortCode As String = ""
            If matchingRows.Length > 0 Then
                SortCode = matchingRows(0)("csCode") & ""
            End If
            ' This call is given no command, transaction or connection argument, unlike the two
            ' deletes above it.
            DB.Cash.DAT.CtrlSet.DeleteCashOrderNoData(SortCode, 0, strCsmKind, intDefYear, TBCsmNo.ToolTip)
            '完成交易更新資料庫
            myTrans.Commit()
            UpdateDeleteData = "Y"
        Catch ex As Exception
            '或有例外狀況發生須復原資料庫
            ToolsFun.WebMsgFun.Show(ex.Message)
            ' Commit was not reached, so closing the connection in Finally rolls the transaction
            ' back. The caller receives "N".
            UpdateDeleteData = "N"
        Finally
            'Dispose命令物件
            myCmd.Dispose()
            ' 關閉資料庫連線
            mySqlConn.Close()
            mySqlConn.Dispose()

        End Try
    End Function

    '編輯資料
    Private Function UpdateEditData() As String
        Dim mySqlConn As SqlClient.SqlConnection
        Dim myCmd As SqlClient.SqlCommand
        Dim myTrans As SqlClient.SqlTransaction

        mySqlConn = MsDbFun.NewConn()
        mySqlConn.Open()
        myCmd = mySqlConn.CreateCommand
        myCmd.CommandType = CommandType.Text
        myTrans = mySqlConn.BeginTransaction
        myCmd.Connection = mySqlConn
        myCmd.Transaction = myTrans

        Try
            '更新主檔
            DB.Cash.DAT.BaseCash.EditCashMainData(intDefYear, TBCsmNo.ToolTip, TBCsmDate.Text, TBCsmDate.Text, TBMemo.Text, objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")), , , , True, strLoginUserName, , , , myCmd, myTrans, mySqlConn)
            ' All detail lines of the record are deleted and then inserted again from objGrid2DT,
            ' so the stored lines match the posted choice exactly.
            DB.Cash.DAT.BaseCash.DeleteCashDtlData(intDefYear, TBCsmNo.ToolTip, , , , , , , , , , , myCmd, myTrans) '更新帳務
            Dim intLoop As Integer
            With objGrid2DT
                For intLoop = 0 To .Rows.Count - 1
                    ' Each line's key fields are inserted within the transaction. After the loop,
                    ' UpdateCashCntMoneyDT recalculates the record's stored count and total, which
                    ' replaces the values typed into the header.
                    DB.Cash.DAT.BaseCash.InsertCashDtlData( _
                    intDefYear, TBCsmNo.ToolTip, _
                    Val(.Rows(intLoop)("acmYear") & ""), Val(.Rows(intLoop)("acmNo") & ""), Val(.Rows(intLoop)("acvNo") & ""), Val(.Rows(intLoop)("acmNo1") & ""), Val(.Rows(intLoop)("acvNo1") & ""), Val(.Rows(intLoop)("acmNo2") & ""), Val(.Rows(intLoop)("acvNo2") & ""), _
                    Val(.Rows(intLoop)("acpPayYear") & ""), Val(.Rows(intLoop)("acpPayNo") & ""), Val(.Rows(intLoop)("acvSubNo") & ""), myCmd, myTrans, mySqlConn, Val(.Rows(intLoop)("acmNoPrv") & "") _
                    )
                Next
            End With

            '更新現金總數及總金額
            DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmNo.ToolTip, , myCmd, mySqlConn, myTrans)

            '完成交易更新資料庫
            myTrans.Commit()
            UpdateEditData = "Y"

        Catch ex As Exception
            '或有例外狀況發生須復原資料庫
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateEditData = "N"
        Finally
            'Dispose命令物件
            myCmd.Dispose()
            ' 關閉資料庫連線
            mySqlConn.Close()
            mySqlConn.Dispose()

        End Try
    End Function

    '新增資料
    Private Function UpdateAddData()
        Dim strCsCode As String
        Dim intCnOrderNo As Integer
        Dim mySqlConn As SqlClient.SqlConnection
        Dim myCmd As SqlClient.SqlCommand
        Dim myTrans As SqlClient.SqlTransaction
        Dim intLoop As Integer


        mySqlConn = MsDbFun.NewConn()
        mySqlConn.Open()
        myCmd = mySqlConn.CreateCommand
        myCmd.CommandType = CommandType.Text
        myTrans = mySqlConn.BeginTransaction
        myCmd.Connection = mySqlConn
        myCmd.Transaction = myTrans

        Try
            ' Stays "N" unless InsertCashMainData returns "Y" and the commit succeeds. Any other
            ' result ends without Commit, so closing the connection rolls back.
            UpdateAddData = "N"
            '新增主檔
            If DB.Cash.DAT.BaseCash.InsertCashMainData(intDefYear, TBCsmNo.ToolTip, TBCsmDate.Text, TBCsmDate.Text, TBMemo.Text, TBCsmCnt.Text, Val(Replace(TBCsmMoney.Text, ",", "")), , , , True, strLoginUserName, , , , myCmd, myTrans) = "Y" Then

                ' The next order number is read for the chosen category and roster, then stored
                ' for the new record inside the transaction.
                strCsCode = ddl_SortList.SelectedValue
                intCnOrderNo = DB.Cash.DAT.CtrlSet.GetMaxCnOrderNoData("0", strCsmKind, strDefUserName, intDefYear, strCsCode, ddl_cashRoster.SelectedValue)
                DB.Cash.DAT.CtrlSet.InsertCashOrderNoData(strCsCode, "0", strCsmKind, TBCsmNo.ToolTip, intDefYear, intCnOrderNo, , , mySqlConn, myTrans)

                With objGrid2DT
                    For intLoop = 0 To .Rows.Count - 1
                        ' These inserts receive only myCmd as their connection argument. The
                        ' command's transaction was set when the method began.
                        DB.Cash.DAT.BaseCash.InsertCashDtlData( _
                        intDefYear, TBCsmNo.ToolTip, _
                        Val(.Rows(intLoop)("acmYear") & ""), Val(.Rows(intLoop)("acmNo") & ""), Val(.Rows(intLoop)("acvNo") & ""), Val(.Rows(intLoop)("acmNo1") & ""), Val(.Rows(intLoop)("acvNo1") & ""), Val(.Rows(intLoop)("acmNo2") & ""), Val(.Rows(intLoop)("acvNo2") & ""), _
                        Val(.Rows(intLoop)("acpPayYear") & ""), Val(.Rows(intLoop)("acpPayNo") & ""), Val(.Rows(intLoop)("acvSubNo") & ""), myCmd, , , Val(.Rows(intLoop)("acmNoPrv") & "") _
                        )
                    Next
                End With

                '更新現金總數及總金額
                DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmNo.ToolTip, , myCmd, mySqlConn, myTrans)

                '完成交易更新資料庫
                myTrans.Commit()
                UpdateAddData = "Y"
            End If

        Catch ex As Exception
            '或有例外狀況發生須復原資料庫
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateAddData = "N"
        Finally
            'Dispose命令物件
            myCmd.Dispose()
            ' 關閉資料庫連線
            mySqlConn.Close()
            mySqlConn.Dispose()

        End Try
    End Function
    '查詢資料
#Region "Search"
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            ' Text that is not a number is sent as 0, which always produces the "not found"
            ' message. The search is limited to the user's categories.
            MoveToCurrentData(If(IsNumeric(TBSearchSql.Text), TBSearchSql.Text, 0), , Nothing, , strCsCodeList)
        End If
        ' Refilling the placeholder makes any later entry a change, so the next search fires
        ' TextChanged again.
        TBSearchSql.Text = "尋找領用編號"
    End Sub
#End Region
#Region "Grid2"
    Private Sub LoadGrid2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parCsCode As String = Nothing)
        Dim strWhereTxt As String
        '因為資料還未處理撥入年度，只好先用字串處理
        strWhereTxt = ""
        Dim objDtlDT As DataTable
        Dim intLoop As Integer
        ' strWhereTxt is always "" here. The status argument comes from the caller: "1" from the
        ' read-only views, 2 for a new record, 3 for an edit.
        objDtlDT = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , , strUnitFilter, strWhereTxt, strCsmKind, , "0", parCsCode, , SortFlag)
        DataGrid2.DataSource = objDtlDT
        DataGrid2.DataBind()
        ' The filter is applied after binding, so the grid shows every row. Only rows with
        ' OrderFlag '1' are copied into objGrid2DT, to be ticked by BindGrid2Data.
        objDtlDT.DefaultView.RowFilter = " OrderFlag='1' " '轉帳庫存
        For intLoop = 0 To objDtlDT.DefaultView.Count - 1
            Dim rowA As DataRow = objGrid2DT.NewRow
            rowA("acmYear") = objDtlDT.DefaultView(intLoop)("acmYear")
            rowA("acmNo") = objDtlDT.DefaultView(intLoop)("acmNo")
            rowA("acvNo") = objDtlDT.DefaultView(intLoop)("acvNo")
            rowA("acmNo1") = objDtlDT.DefaultView(intLoop)("acmNo1")
            rowA("acvNo1") = objDtlDT.DefaultView(intLoop)("acvNo1")
            rowA("acmNo2") = objDtlDT.DefaultView(intLoop)("acmNo2")
            rowA("acvNo2") = objDtlDT.DefaultView(intLoop)("acvNo2")
            rowA("acpPayYear") = objDtlDT.DefaultView(intLoop)("acpPayYear")
            rowA("acpPayNo") = objDtlDT.DefaultView(intLoop)("acpPayNo")
            rowA("acvSubNo") = objDtlDT.DefaultView(intLoop)("acvSubNo")
            rowA("acmNoPrv") = objDtlDT.DefaultView(intLoop)("acmNoPrv")

            objGrid2DT.Rows.Add(rowA)
        Next

        ' Must run after DataBind, because it ticks the checkboxes of the rows that were just
        ' created.
        BindGrid2Data()
    End Sub
    Private Function SaveGrid2Data() As Integer
        '將Datagrid2的資料存入 objGrid2DT，以供還原及統計使用
        Dim intLoopA As Integer
        With DataGrid2
            Dim objCbox As HtmlControls.HtmlInputCheckBox
            ' Copies every checked row that has a CBdgSelect box into objGrid2DT. Unchecked rows
            ' are skipped.
            For intLoopA = 0 To .Items.Count - 1
                objCbox = .Items(intLoopA).FindControl("CBdgSelect")
                If objCbox IsNot Nothing Then
                    If objCbox.Checked = True Then

                        Dim rowA As DataRow = objGrid2DT.NewRow
                        rowA("acmYear") = Val(CType(.Items(intLoopA).FindControl("labacmYear"), Label).Text)
                        rowA("acmNo") = Val(CType(.Items(intLoopA).FindControl("labacmNo"), Label).Text)
                        rowA("acvNo") = Val(CType(.Items(intLoopA).FindControl("labacvNo"), Label).Text)
                        rowA("acmNo1") = Val(CType(.Items(intLoopA).FindControl("labacmNo1"), Label).Text)
                        rowA("acvNo1") = Val(CType(.Items(intLoopA).FindControl("labacvNo1"), Label).Text)
                        rowA("acmNo2") = Val(CType(.Items(intLoopA).FindControl("labacmNo2"), Label).Text)
                        rowA("acvNo2") = Val(CType(.Items(intLoopA).FindControl("labacvNo2"), Label).Text)
                        rowA("acpPayYear") = Val(CType(.Items(intLoopA).FindControl("labacpPayYear"), Label).Text)
                        rowA("acpPayNo") = Val(CType(.Items(intLoopA).FindControl("labacpPayNo"), Label).Text)
                        rowA("acvSubNo") = Val(CType(.Items(intLoopA).FindControl("labacvSubNo"), Label).Text)
                        rowA("acmNoPrv") = Val(CType(.Items(intLoopA).FindControl("labacmNoPrv"), Label).Text)
                        ' The money is stored without commas, for example "1,250" becomes 1250, so
                        ' that CheckAllInputData can add it up.
                        rowA("acvMoney") = Val(Replace(CType(.Items(intLoopA).FindControl("LBdgMoney"), Label).Text, ",", ""))

                        objGrid2DT.Rows.Add(rowA)
                    End If
                End If
            Next intLoopA
        End With
        Return checkedCnt
    End Function

    Private Sub BindGrid2Data()
        Dim intLoopA, intLoopC As Integer
        Dim objCbox As HtmlControls.HtmlInputCheckBox
        Dim blnEditMode As Boolean
        ' The header select-all checkbox is enabled only in add and edit mode.
        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
            blnEditMode = True
            DisableGrid2Checkbox(blnEditMode)
        Else
            blnEditMode = False
            DisableGrid2Checkbox()
        End If
        '當Dagrid2 有轉帳庫存的資料時
        Dim CheckDeleteFlag As Boolean = True ' True；沒有停用的欄位
        ' For each kept line, the first grid row whose eleven key fields all match is ticked. This
        ' costs rows times items comparisons.
        If objGrid2DT.Rows.Count > 0 Then
            For intLoopC = 0 To objGrid2DT.Rows.Count - 1
                With DataGrid2
                    For intLoopA = 0 To .Items.Count - 1
                        '將動支與沖銷相同的資料，打上勾勾
                        If Val(objGrid2DT.Rows(intLoopC)("acmYear") & "") = Val(CType(.Items(intLoopA).FindControl("labacmYear"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acmNo") & "") = Val(CType(.Items(intLoopA).FindControl("labacmNo"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acvNo") & "") = Val(CType(.Items(intLoopA).FindControl("labacvNo"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acmNo1") & "") = Val(CType(.Items(intLoopA).FindControl("labacmNo1"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acvNo1") & "") = Val(CType(.Items(intLoopA).FindControl("labacvNo1"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acmNo2") & "") = Val(CType(.Items(intLoopA).FindControl("labacmNo2"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acvNo2") & "") = Val(CType(.Items(intLoopA).FindControl("labacvNo2"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acpPayYear") & "") = Val(CType(.Items(intLoopA).FindControl("labacpPayYear"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acpPayNo") & "") = Val(CType(.Items(intLoopA).FindControl("labacpPayNo"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acvSubNo") & "") = Val(CType(.Items(intLoopA).FindControl("labacvSubNo"), Label).Text) And _
                           Val(objGrid2DT.Rows(intLoopC)("acmNoPrv") & "") = Val(CType(.Items(intLoopA).FindControl("labacmNoPrv"), Label).Text) Then
                            objCbox = .Items(intLoopA).FindControl("CBdgSelect")
                            If objCbox IsNot Nothing Then
                                objCbox.Checked = True
                                ' A ticked row can be changed only in add or edit mode.
                                objCbox.Disabled = IIf(blnEditMode = True, False, True)
                            End If
                            Dim strIsReturn As String = CType(.Items(intLoopA).FindControl("LBIsReturn"), Label).Text
                            '檢查動支的所有傳票是否均已撥還註銷
                            If strIsReturn <> "0" Then
                                ' A line whose LBIsReturn is not "0" stays locked even during
                                ' entry. It also marks the record as not deletable.
                                objCbox.Disabled = True
                                objCbox.Attributes.Add("title", "已做撥還作業，無法取消選取!")
                                CheckDeleteFlag = False '某一筆已作業
                            End If
                            Exit For
                        End If
                    Next
                End With
            Next intLoopC
        End If
        ' Outside entry, the delete button is enabled only if no ticked line is locked this way.
        If ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "add" Then
            If Not CheckDeleteFlag Then
                BtnDelete.Enabled = False
                BtnDelete.ToolTip = "某筆動支已做撥還作業，故無法刪除!"
            Else
                BtnDelete.Enabled = True
                BtnDelete.ToolTip = ""
            End If
        End If
    End Sub

    Private Sub BindGrid2DataV1()
        Dim intLoopA, intLoopC As Integer
        Dim objCbox As HtmlControls.HtmlInputCheckBox
        ' Outside add and edit, every row with OrderFlag 1 is shown ticked and locked. During
        ' entry, matching lines are ticked; with no kept lines, the OrderFlag 1 rows are ticked
        ' and left open.
        If ViewState("strWorkStatus") <> "add" And ViewState("strWorkStatus") <> "edit" Then
            '當不為"新增"或"編輯"時，有動支的資料"都要"打上勾勾
            With DataGrid2
                For intLoopA = 0 To .Items.Count - 1
                    If Val(CType(.Items(intLoopA).FindControl("labOrderFlag"), Label).Text) = 1 Then
                        objCbox = .Items(intLoopA).FindControl("CBdgSelect")
                        If objCbox IsNot Nothing Then
                            objCbox.Checked = True
                            objCbox.Disabled = True
                        End If
                    End If
                Next intLoopA
            End With
        Else '當為"新增"或"編輯"時
            '當第二個Grid有轉帳庫存的資料時
            If objGrid2DT.Rows.Count > 0 Then
                For intLoopC = 0 To objGrid2DT.Rows.Count - 1
                    With DataGrid2
                        For intLoopA = 0 To .Items.Count - 1
                            '將動支與沖銷相同的資料，打上勾勾
                            If objGrid2DT.Rows(intLoopC)("acmYear") = Val(CType(.Items(intLoopA).FindControl("labacmYear"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acmNo") = Val(CType(.Items(intLoopA).FindControl("labacmNo"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acvNo") = Val(CType(.Items(intLoopA).FindControl("labacvNo"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acmNo1") = Val(CType(.Items(intLoopA).FindControl("labacmNo1"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acvNo1") = Val(CType(.Items(intLoopA).FindControl("labacvNo1"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acmNo2") = Val(CType(.Items(intLoopA).FindControl("labacmNo2"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acvNo2") = Val(CType(.Items(intLoopA).FindControl("labacvNo2"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acpPayYear") = Val(CType(.Items(intLoopA).FindControl("labacpPayYear"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acpPayNo") = Val(CType(.Items(intLoopA).FindControl("labacpPayNo"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acvSubNo") = Val(CType(.Items(intLoopA).FindControl("labacvSubNo"), Label).Text) And _
                               objGrid2DT.Rows(intLoopC)("acmNoPrv") = Val(CType(.Items(intLoopA).FindControl("labacmNoPrv"), Label).Text) Then
                                If objCbox IsNot Nothing Then
                                    objCbox.Checked = True
                                End If
                                Exit For
                            End If
                        Next
                    End With
                Next intLoopC
            Else
                '當第二個Grid沒有資料時，必須將只能轉帳庫存的資料打開，使用者才能點選
                With DataGrid2
                    For intLoopA = 0 To .Items.Count - 1
                        If Val(CType(.Items(intLoopA).FindControl("labOrderFlag"), Label).Text) = 1 Then
                            objCbox = .Items(intLoopA).FindControl("CBdgSelect")
                            If objCbox IsNot Nothing Then
                                objCbox.Checked = True
                                objCbox.Disabled = False
                            End If
                        End If
                    Next intLoopA
                End With
            End If
        End If

    End Sub


    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        ' For each data row, the checkbox is locked according to the plan and use names, the
        ' voucher and the group number, and the client click handler is attached.
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.EditItem Then
            Dim objCbox As HtmlControls.HtmlInputCheckBox
            objCbox = e.Item.FindControl("CBdgSelect")
            Dim mPlanName As String, mOutlayName As String, mVWordNum As String
            ' Empty label text arrives as "&nbsp;", so that marker is removed before testing for
            ' an empty name.
            mPlanName = Replace(CType(e.Item.FindControl("lab_plnPlanName"), Label).Text, "&nbsp;", "")
            mOutlayName = Replace(CType(e.Item.FindControl("lab_oulOutlayName"), Label).Text, "&nbsp;", "")
            mVWordNum = CType(e.Item.FindControl("linkacmWordNum"), HyperLink).ToolTip
            Dim mGroupNo As String = ""

            If CType(e.Item.FindControl("lbAcpGroupNo"), Label) IsNot Nothing Then
                mGroupNo = CType(e.Item.FindControl("lbAcpGroupNo"), Label).Text
            End If
            ' If both names are present, the row is enabled. If only the use name is missing,
            ' GetNonOutlayCodeDT decides. If both are missing, nothing in this block changes the
            ' checkbox.
            If mPlanName = "" Or mOutlayName = "" Then
                If mPlanName <> "" Then
                    Dim mdt As DataTable = DB.Cash.DAT.ActAccCode.GetNonOutlayCodeDT(CType(CType(e.Item.FindControl("LBdgAcmYear"), Label).Text, Integer), CType(e.Item.FindControl("LBdgPlnPlanCode"), Label).Text, CType(e.Item.FindControl("LBdgUnitNo"), Label).Text)
                    If mdt.Rows.Count = 0 Then
                        ' When there is no allowed code, the rows already bound with the same
                        ' voucher number are locked too. A voucher is then never only partly
                        ' selectable.
                        For idx As Integer = 0 To e.Item.ItemIndex - 1
                            Dim mWordNum As String = CType(DataGrid2.Items(idx).FindControl("linkacmWordNum"), HyperLink).ToolTip
                            Dim objCbox2 As HtmlControls.HtmlInputCheckBox = DataGrid2.Items(idx).FindControl("CBdgSelect")
                            If mWordNum = mVWordNum Then
                                objCbox2.Disabled = True
                            End If
                        Next
                        objCbox.Disabled = True
                        objCbox.Attributes.Add("title", "未設定計畫或用途別名稱，無法支領")
                    End If
                End If
            Else
                objCbox.Disabled = False
            End If
            For Each prev As DataGridItem In DataGrid2.Items   'a line of a voucher that an earlier line locked for its plan or use category is locked too
                ' The title text acts as the marker. It must stay exactly the same as the title
                ' set a few lines above, or later lines of the voucher are not locked.
                If CType(prev.FindControl("linkacmWordNum"), HyperLink).ToolTip = mVWordNum AndAlso CType(prev.FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox).Attributes("title") = "未設定計畫或用途別名稱，無法支領" Then objCbox.Disabled = True
            Next
            '同傳票傳票沒處理
            If mGroupNo <> "" Then
                ' A row that already has a group number is locked whatever the checks above
                ' decided.
                objCbox.Disabled = True
                objCbox.Attributes.Add("title", "已開傳票:" & mGroupNo & "。無法異動!")
            End If

            objCbox.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            ' The voucher number is passed to the client-side checkSelect handler and is also
            ' stored in alt.
            objCbox.Attributes.Add("onclick", "checkSelect('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")
            ' After a scan or a failed save, checkedFlag is copied into the checkbox. A row
            ' without that column throws, and the error is ignored.
            If FromScanFlag = True Then
                Try
                    objCbox.Attributes.Add("checked", DataBinder.Eval(e.Item.DataItem, "checkedFlag"))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub DisableGrid2Checkbox(Optional ByVal parEnableFlag As Boolean = False)
        Dim objItem As Control
        With DataGrid2
            ' The header row is taken as the first child of the grid's table. If the header
            ' checkbox is missing, the resulting error is ignored.
            objItem = .Controls(0).Controls(0)
            Try
                CType(objItem.FindControl("CBdgSelectAll1"), CheckBox).Enabled = parEnableFlag
            Catch ex As Exception
            End Try
        End With
    End Sub
#End Region
    Private Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        ' Binding is done in PreRender, so the page and selection reset made here after
        ' BindGrid1Data still takes effect.
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub ddl_PaymentKind_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_PaymentKind.SelectedIndexChanged
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Protected Sub BtnSetCode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The row index is read from the sender's CssClass, so the button's CssClass must hold
        ' that row number.
        Dim idx As Integer = CType(sender.cssclass, Integer)
        Dim cWordNum As String = CType(DataGrid2.Items(idx).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip
        ' Opens the payment page for that voucher number. Response.Redirect ends this request.
        Response.Redirect("../UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=" & cWordNum)
    End Sub


    Private Sub ddl_Sort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_Sort.SelectedIndexChanged
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub ddl_cashRoster_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_cashRoster.SelectedIndexChanged
        ' A new roster entry lists the lines open to it as if for a new record. The totals are
        ' reset because nothing is ticked yet.
        LoadGrid2Data(intDefYear, Nothing, 2, InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(ddl_cashRoster.SelectedValue))
        TBCsmCnt.Text = "0"
        TBCsmMoney.Text = "0"
    End Sub

    Private Sub ddl_SortList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_SortList.SelectedIndexChanged
        ' Only the roster list depends on the category list, so only the roster is rebound.
        BindDDLRosterData()
    End Sub
    Protected Sub txt_acmWordNum_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txt_acmWordNum.TextChanged
        ' Set first, so that PreRender keeps the grid as posted and does not reload it over the
        ' scanned ticks.
        FromScanFlag = True
        Dim objDT_Scan As DataTable
        ' The scanned text is used as a session key. If nothing under that key is a DataTable, no
        ' line is ticked, but the totals are still recalculated.
        objDT_Scan = TryCast(Session(txt_acmWordNum.Text), DataTable)
        If objDT_Scan IsNot Nothing Then SaveDataGrid2_ScanDT(objDT_Scan)
        SumDataGrid2Data()
    End Sub

    Private Function SaveDataGrid2_ScanDT(ByVal objDT_Scan As DataTable)
        '將掃描的資料在Datagrid2中打上勾勾

        Dim intLoopA, intLoopC As Integer
        Dim objCbox As HtmlControls.HtmlInputCheckBox
        Dim blnEditMode As Boolean

        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
            blnEditMode = True
        Else
            blnEditMode = False
        End If
        With objDT_Scan
            For intLoopC = 0 To .Rows.Count - 1

                For intLoopA = 0 To DataGrid2.Items.Count - 1
                    ' The match uses ten key fields; acmNoPrv is not compared. Only the first
                    ' matching grid row is ticked for each scanned row.
                    objCbox = DataGrid2.Items(intLoopA).FindControl("CBdgSelect")
                    '將動支與沖銷相同的資料，打上勾勾
                    If .Rows(intLoopC)("acmYear") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacmYear"), Label).Text) And _
                       .Rows(intLoopC)("acmNo") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacmNo"), Label).Text) And _
                       .Rows(intLoopC)("acvNo") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacvNo"), Label).Text) And _
                       .Rows(intLoopC)("acmNo1") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacmNo1"), Label).Text) And _
                       .Rows(intLoopC)("acvNo1") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacvNo1"), Label).Text) And _
                       .Rows(intLoopC)("acmNo2") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacmNo2"), Label).Text) And _
                       .Rows(intLoopC)("acvNo2") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacvNo2"), Label).Text) And _
                       .Rows(intLoopC)("acpPayYear") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacpPayYear"), Label).Text) And _
                       .Rows(intLoopC)("acpPayNo") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacpPayNo"), Label).Text) And _
                       .Rows(intLoopC)("acvSubNo") = Val(CType(DataGrid2.Items(intLoopA).FindControl("labacvSubNo"), Label).Text) Then
                        If objCbox IsNot Nothing AndAlso Not objCbox.Disabled Then   'a locked line stays as it is
                            objCbox.Checked = True
                            ' A ticked row stays open in add or edit mode and is locked otherwise.
                            objCbox.Disabled = IIf(blnEditMode = True, False, True)
                        End If
                        Exit For
                    End If
                Next
            Next intLoopC
        End With
        Return objDT_Scan
    End Function

    Private Sub SumDataGrid2Data()
        Dim mCnt As Integer, mMoney As Double
        ' Every row must have CBdgSelect. For example, ticked rows of 1,000 and 250 give a count
        ' of 2 and a money of 1250, with no separators.
        For idx As Integer = 0 To DataGrid2.Items.Count - 1
            Dim objCbox As HtmlControls.HtmlInputCheckBox = DataGrid2.Items(idx).FindControl("CBdgSelect")
            Dim MoneyLbl As Label = CType(DataGrid2.Items(idx).FindControl("LBdgMoney"), Label)
            If objCbox.Checked Then
                mCnt += 1
                mMoney += Val(Replace(MoneyLbl.Text, ",", ""))
            End If
        Next
        TBCsmCnt.Text = mCnt
        TBCsmMoney.Text = mMoney
    End Sub

    ''' <summary>
    ''' Set to True by btn_Reload_Click; nothing in this class reads it.
    ''' </summary>
    Public Property ReloadState() As Boolean
        Get
            Return ReloadFlag
        End Get
        Set(ByVal Value As Boolean)
            ReloadFlag = Value
        End Set
    End Property
    Protected Sub btn_Reload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_Reload.Click
        ReloadState = True
        ' The ticked lines are copied into objGrid2DT first.
        SaveGrid2Data()
        If ViewState("strWorkStatus") = "edit" Then
            ' The record number comes from the selected Grid1 row, so a row must be selected while
            ' editing.
            BIZ.Cash.DAT.CachChange.CheckDiffrenceData("0", intDefYear, CType(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip, Integer))
            ' Called without a transaction. It returns a table whose CNT and totalMoney fields
            ' refill the header.
            Dim objDT_CntMoney As DataTable = DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, CType(TBCsmNo.ToolTip, Integer), "")
            If objDT_CntMoney.Rows.Count > 0 Then
                TBCsmCnt.Text = objDT_CntMoney.Rows(0)("CNT").ToString
                Dim totalMoney As Decimal = 0
                ' If the value cannot be parsed, the total stays 0. For example, 12345 is shown as
                ' "12,345".
                Decimal.TryParse(objDT_CntMoney.Rows(0)("totalMoney").ToString, totalMoney)
                TBCsmMoney.Text = totalMoney.ToString("#,0")
            End If
        End If
    End Sub
End Class
