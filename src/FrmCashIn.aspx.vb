Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.Cash.DAT
Imports DB.Cash.DAT.BaseCash
Imports DB.Cash.DAT.ActCashDT
Imports DB.Cash.DAT.ActCashVal
Imports DB.Cash.DAT.CtrlSet
Imports DB.LSBAct.DAT.BasicData
Imports DB.Base.BIZ.BaseBiz
Imports DB.SystemData.DAT.SysDataDT
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebDDListFun
Imports InformationSecurityDefense.Defense_XSS


Partial Public Class FrmCashIn
    Inherits System.Web.UI.Page

    Dim intDefYear As Integer                       '登入者選定的預設年度
    Dim intDefMonth As Integer                      '登入者選定的預設月份
    ''' <summary>
    ''' Receives the value after the "mod=" key in the menu's mnuMode string, which Page_Load parses
    ''' on every request.
    ''' </summary>
    Dim strModFlag As String
    ''' <summary>
    ''' Set by BindGrid1Data when a new data source is assigned. PreRender then binds DataGrid1 once
    ''' and clears the flag, so several handlers in one postback still lead to a single DataBind.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Holds the csmNo of a record saved in add mode. PreRender uses it to locate that record with
    ''' MoveToCurrentData and then resets it. As a page field, it lasts only for the current
    ''' request.
    ''' </summary>
    Dim intAddNo As Integer
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepNo As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    Dim strLoginDepNo As String
    Dim strLoginUserName As String
    Dim strLoginUserNo As String
    Dim strLoginDepName As String
    ''' <summary>
    ''' Cash class rows linked to the default user name. Their csCode column builds strCsCodeList,
    ''' and BindDDLControlData can use them as a dropdown source.
    ''' </summary>
    Dim objDT_CashKindUser As DataTable
    ''' <summary>
    ''' Quoted, comma-separated csCode list such as 'A','B', or "" when no cash classes exist.
    ''' BindGrid1Data falls back to it as the class filter when ddl_Sort has an empty selection.
    ''' </summary>
    Dim strCsCodeList As String

    ''' <summary>
    ''' Runs on every request, because page fields are not kept between postbacks. It checks the
    ''' session, copies session values into fields, checks menu permission and rebuilds the class
    ''' list. Only on the first load does it fill the dropdowns and queue the grid binding.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '去session檢查是否有這人若沒有導向到login中
        CheckSession(Me, Session.Item("Default_UserName"), DB.LSBAct.DAT.UserLevelEnum.AppUser)

        ' Reads these session values every time. Later queries, numbering and initial button
        ' states all depend on them.
        intDefYear = Session.Item("Default_Year")     '取出登入者選定的預設年度
        intDefMonth = Session.Item("Default_Month")   '取出登入者選定的預設月份

        strDefDepNo = Session.Item("Default_UnitNo")
        strDefUserNo = Session.Item("Default_UserNo")
        strDefUserName = Session.Item("Default_UserName")
        strDefDepName = Session.Item("Default_UnitName")
        strDefRankNo = Session.Item("Default_RankNo")
        strDefTeamNo = Session.Item("default_TeamNo")
        strDefTeamName = Session.Item("default_TeamName")

        strLoginDepName = Session.Item("Login_UnitName")
        strLoginUserName = Session.Item("Login_UserName")
        strLoginDepNo = Session.Item("Login_UnitNo")
        strLoginUserNo = Session.Item("Login_UserNo")

        '取出模式存於strModFlag中
        Dim strMenuID As String = Request.QueryString("MenuID") : Dim objSortmnu As SortedList
        ' In VB a string compared with Nothing is treated as "". A missing or empty MenuID
        ' therefore falls into the no-permission branch.
        If strMenuID <> Nothing Then
            objSortmnu = GetMenuModeDT(strMenuID)
            ' An empty PK_MnuNo from the menu lookup means the user may not open this unit.
            ' Response.End stops the page before any binding happens.
            If objSortmnu.Item("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' The mode string is split on "&" and each piece on "=", with the key compared
                ' case-insensitively. For example, "view=1&mod=A" sets strModFlag to "A". If "mod"
                ' appears twice, the last one wins.
                Dim strModeAry As String() = Split(objSortmnu.Item("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(strModeAry)
                    If LCase(Split(strModeAry(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strModeAry(i), "=")(1)
                    End If
                Next
            End If
        Else '若沒有選單ID則不給權限       
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '叫出員工組別代號
        Me.objDT_CashKindUser = GetCashKindUserDT("0", strDefUserName)
        ' The user's code list is built only when class records exist for "0". An empty
        ' strCsCodeList later switches the dropdown sources to the unfiltered list.
        Dim objDT_CashCs As DataTable = GetCashCsDT("0")
        If objDT_CashCs.Rows.Count > 0 Then
            strCsCodeList = GetCsCodeListData(objDT_CashKindUser)
        Else
            strCsCodeList = ""
        End If

        If IsPostBack = False Then
            '取出月別
            DDLSortMonth.SelectedIndex = intDefMonth

            '加入刪除動作的確認函式
            BtnDelete.Attributes.Add("onclick", _
               "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

            '資金來源& 用途類別& 資金類別
            BindDDLSortData()
            '現金控制檔 金錢類別
            BindDDLSortListData()

            '先取出存檔時所該具備的按鈕狀態
            BtnSaveStatus()
            '由傳入條件取 DataGrid1 的資料
            BindGrid1Data(0, Nothing, intDefYear, 0, DDLSortStatus.SelectedValue, Nothing, Nothing, Nothing, DDLSortMonth.SelectedValue, Nothing)
        End If
    End Sub

    '資金& 用途類別資料 
    Public Sub BindDDLSortData()
        ' The second argument to GetCashCsDT is the default user name only when a user code list
        ' exists; otherwise it is "". The first case limits the choices to that user's classes.
        With ddl_Sort
            .DataSource = GetCashCsDT("0", IIf(strCsCodeList = "", "", strDefUserName))
            .DataTextField = "csName"
            .DataValueField = "csCode"
            .DataBind()
        End With

        ' An "..." entry is added only when there is more than one class. Choosing it gives an
        ' empty value, which makes BindGrid1Data filter by the whole strCsCodeList.
        If ddl_Sort.Items.Count > 1 Then
            AddItem(ddl_Sort.Items, "", "...")
        End If
    End Sub

    '現金控制檔
    Public Sub BindDDLSortListData()
        ' Uses the same source as ddl_Sort but without the "..." entry. The entry form's class
        ' selector therefore holds only concrete csCode values.
        With ddl_cashSort
            .DataSource = GetCashCsDT("0", IIf(strCsCodeList = "", "", strDefUserName))  '依版型控制可使用者
            .DataTextField = "csName"
            .DataValueField = "csCode"
            .DataBind()
        End With
    End Sub

    '用組別資料繫結下拉式選單以便選擇 
    Public Sub BindDDLControlData()
        ' Alternative binding that fills both class dropdowns from the user's own class rows
        ' instead of GetCashCsDT.
        With ddl_cashSort
            .DataSource = objDT_CashKindUser
            .DataTextField = "csName"
            .DataValueField = "csCode"
            .DataBind()
        End With

        With ddl_Sort
            .DataSource = objDT_CashKindUser
            .DataTextField = "csName"
            .DataValueField = "csCode"
            .DataBind()
        End With

        ' As in BindDDLSortData, the "..." choice appears only when there are at least two
        ' classes.
        If ddl_Sort.Items.Count > 1 Then
            AddItem(ddl_Sort.Items, "", "...")
        End If
    End Sub

    ''' <summary>
    ''' Turns the csCode column into a SQL-style quoted list. Rows A and B give "'A','B'" after the
    ''' trailing comma is cut. With no rows the result is "''", so callers always get at least one
    ''' quoted item.
    ''' </summary>
    Public Function GetCsCodeListData(ByVal objDT As DataTable) As String
        Dim strCsCode As String = ""
        If objDT.Rows.Count > 0 Then
            For i As Integer = 0 To objDT.Rows.Count - 1
                ' Appending "" turns a DBNull csCode into an empty string instead of raising an
                ' error.
                strCsCode = strCsCode & "'" & objDT.Rows(i).Item("csCode") & "" & "',"
            Next
        End If
        If strCsCode <> "" Then
            If Right(strCsCode, 1) = "," Then
                strCsCode = Mid(strCsCode, 1, strCsCode.Length - 1)
            End If
        Else
            strCsCode = "''"
        End If
        Return strCsCode
    End Function

    '網頁輸出前用以下函式繫結 DataGrid1 
    Private Sub FrmCashIn_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' The deferred binding from BindGrid1Data happens here, so the grid reflects every filter
        ' change made earlier in the postback.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        ' "search" status re-queries with default arguments, binds right away, selects a valid
        ' row, marks it "V" and loads that record into the form fields.
        If Me.ViewState("strWorkStatus") = "search" Then
            '儲存後直接導到最上筆-----------------------------------------------------------
            BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Cells(2) holds cinNo, Cells(1) holds csmYear, the LBCsmNo tooltip holds csmNo
                ' and the LBSort tooltip holds csCode. The csCode is wrapped in quotes to match
                ' the quoted-list filter format.
                GetCurrentData(Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), , Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), Val(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), , , "'" + CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip + "'")
            End If
            '--------------------------------------------------------------------------------
        Else    '瀏覽狀態--------------------------------------------------------------------
            ' Browse state: any status other than add or edit, including "", "save", "cancel",
            ' "Delete" and "Print".
            If Me.ViewState("strWorkStatus") <> "add" AndAlso _
                    Me.ViewState("strWorkStatus") <> "edit" Then

                ' After an add in this postback, the saved csmNo is used to find the new record.
                ' This also resets the month and status filters to match that record.
                If intAddNo <> 0 Then
                    MoveToCurrentData(0, Nothing, intAddNo)
                    intAddNo = 0
                End If

                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    If intAddNo <> 0 Then

                    Else
                        ' Loads the full details of the selected grid row into the input fields,
                        ' using the same key cells as the search branch.
                        GetCurrentData(Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text),
                        Nothing, Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), Val(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), , , "'" + CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip + "'")
                    End If
                    ' Marks the current row with "V" in the selection column.
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Else
                    ' With no rows there is nothing to show, so the fields are reset to their
                    ' defaults.
                    TxtClear()      '清空表格欄
                End If
                BtnSaveStatus()     '設定存檔後的可使用鍵
                ' The status is cleared, so the next postback starts in plain browse state.
                Me.ViewState("strWorkStatus") = ""
            Else
                ' In add or edit the typed field values must survive. Only the grid selection is
                ' clamped and marked; no record is reloaded.
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                End If
            End If
        End If

        '設定主畫面按鈕狀態
        If Me.ViewState("strWorkStatus") <> "add" AndAlso _
          Me.ViewState("strWorkStatus") <> "edit" Then CheckBtnFun()

        '取出撥入總金額
        Dim objDT_ActCashEmb As DataTable = GetCashInVal(intDefYear, , 2, , , , , "'" + ddl_Sort.SelectedValue + "'")

        '控制新增期初撥入
        Dim objDT_CashCs As DataTable = GetCashCsDT("0")
        ' Example: with no class chosen and class records present, the initial-transfer button is
        ' off. With no class records at all, it is on only while the first column of the total is
        ' zero or less.
        If ddl_Sort.SelectedValue = "" Then
            If objDT_CashCs.Rows.Count > 0 Then
                BtnAddInital.Enabled = False
            Else
                If Val(objDT_ActCashEmb.Rows(0).Item(0) & "") > 0 Then
                    BtnAddInital.Enabled = False
                Else
                    BtnAddInital.Enabled = True
                End If
            End If
        Else
            ' With a class chosen, a positive total turns the button off. Otherwise it is on only
            ' outside add and edit. If the total query returns no rows, the button keeps its
            ' previous state.
            If objDT_ActCashEmb.Rows.Count > 0 Then
                If Val(objDT_ActCashEmb.Rows(0).Item(0) & "") > 0 Then
                    BtnAddInital.Enabled = False
                Else
                    If Me.ViewState("strWorkStatus") <> "add" AndAlso _
                       Me.ViewState("strWorkStatus") <> "edit" Then
                        BtnAddInital.Enabled = True
                    Else
                        BtnAddInital.Enabled = False
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A positive cinNo in Cells(2) means the selected row already has a cash-in record: it can be
    ''' edited or deleted but not added. A zero cinNo allows only add. An empty grid leaves the
    ''' buttons unchanged.
    ''' </summary>
    Private Sub CheckBtnFun()
        '檢查選取的DataGrid項目是否超出了範圍
        CheckGrid1IndexValide()
        If DataGrid1.Items.Count > 0 Then
            If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text) > 0 Then
                'If 「傳票年度」和「撥入傳票號碼」非 空值 Then
                BtnAdd.Enabled = False
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
            Else
                BtnAdd.Enabled = True
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
            End If
        End If
    End Sub

    '設定按了新增或修改後可使用的按鈕
    Private Sub BtnAddStatus()
        ' Edit mode locks the record buttons and filters, opens the input fields and class
        ' selector, and stores the grid position so selection clicks can be undone.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        TBCinDate.Enabled = True
        TBMemo.Enabled = True
        TBCinMoney.Enabled = True

        '下拉式選單
        DDLSortMonth.Enabled = False
        DDLSortStatus.Enabled = False

        BtnPhrase.Disabled = False

        '現金控制檔
        ddl_cashSort.Enabled = True '依版型控制可使用者
        ddl_Sort.Enabled = False    '依版型控制可使用者
        ' Stores the page and row in ViewState. DataGrid1_SelectedIndexChanged restores intRecNo
        ' while the user is in add or edit.
        GetCurrentIndex()           '記錄儲存當時的DataGrid1頁次與項次
    End Sub

    '設定資料存檔後可使用的按鈕
    Private Sub BtnSaveStatus()
        ' Add needs a selected grid row, because new records take their csm keys and default
        ' amount from it. It is enabled only when rows exist.
        If DataGrid1.Items.Count > 0 Then
            BtnAdd.Enabled = True
        Else
            BtnAdd.Enabled = False
        End If
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True


        ' In browse mode the inputs are read-only and the filters are usable. This mirrors
        ' BtnAddStatus.
        TBCinDate.Enabled = False
        TBMemo.Enabled = False
        TBCinMoney.Enabled = False

        '下拉式選單
        DDLSortMonth.Enabled = True
        DDLSortStatus.Enabled = True

        BtnPhrase.Disabled = True


        '現金控制檔
        ddl_cashSort.Enabled = False '依版型控制可使用者
        ddl_Sort.Enabled = True '依版型控制可使用者

        ' Only the first load sets the status filter to "1". Later postbacks keep the user's
        ' choice.
        If Not IsPostBack Then DDLSortStatus.SelectedValue = "1"
    End Sub

    '清空資料輸入欄
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' The reset flag fills in today's date converted by WDateToCDate; otherwise the date is
        ' blanked.
        If parReSetFlag Then
            TBCinDate.Text = WDateToCDate(Format(Now.Date, "yyyy/MM/dd"))
        Else
            TBCinDate.Text = ""
        End If

        TBCinYear.Text = intDefYear
        TBCinNo.Text = ""
        TBCinNo.ToolTip = ""
        ' TBCsmYear and TBCsmNo both equal to "0" mark an initial transfer, set by
        ' BtnAddInital_Click: the memo is preset and the amount is 0. In a normal add these boxes
        ' still hold the selected row's keys from ShowGridSelectData.
        If Me.ViewState("strWorkStatus") = "add" Then
            If TBCsmYear.Text = "0" And TBCsmNo.Text = "0" Then
                TBMemo.Text = "期初撥入"
                TBCinMoney.Text = 0
            Else
                TBMemo.Text = ""
                ' Copies the selected row's Cells(6) amount as the default. An invalid
                ' SelectedIndex such as -1 throws, and the amount falls back to 0.
                Try
                    TBCinMoney.Text = XSSHtmlEncode(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(6).Text)
                Catch ex As Exception
                    TBCinMoney.Text = 0
                End Try
            End If
        Else
            TBMemo.Text = ""
            TBCinMoney.Text = 0
        End If

    End Sub

    '點選新增期初撥入按鈕時把一些按鈕改成可用 
    Protected Sub BtnAddInital_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAddInital.Click
        ' Steps run in this order on purpose. The status must be "add" and the csm boxes "0"
        ' before TxtClear runs, so it picks the initial-transfer defaults. The AddInital flag
        ' makes CheckAllInputData skip the amount checks.
        Me.ViewState("strWorkStatus") = "add"
        Me.ViewState("AddInital") = "AddInital"
        TBCsmYear.Text = "0"
        TBCsmNo.Text = "0"
        ' Setting a value that ddl_cashSort lacks, such as the empty "..." value, throws. The
        ' exception is swallowed and the current class selection is kept.
        Try
            ddl_cashSort.SelectedValue = ddl_Sort.SelectedValue
        Catch ex As Exception
        End Try
        TxtClear(True)
        ' The next number comes from GetDbTableYearInc over CashIn.cinNo within cinYear =
        ' intDefYear. It is also kept in the ToolTip, which the add, edit and delete routines read
        ' as the record key.
        TBCinNo.ToolTip = GetDbTableYearInc("CashIn", "cinYear", intDefYear, "cinNo", 1, False)
        TBCinNo.Text = TBCinNo.ToolTip
        GetCurrentIndex()           '記錄儲存當時的DataGrid1頁次與項次
        ' The status is already "add", so every row's select link is disabled.
        DisableGrid1LinkBtn()       '設定DataGrid不可被點選

        BtnAddStatus()              '設定新增或修改後可用的鈕
    End Sub

    '點選新增按鈕時把一些按鈕改成可用 
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' Normal add. TBCsmYear and TBCsmNo keep the selected row's keys, so the new cash-in is
        ' tied to that row.
        Me.ViewState("strWorkStatus") = "add"

        TxtClear(True)              '清空表格欄

        TBCinNo.ToolTip = GetDbTableYearInc("CashIn", "cinYear", intDefYear, "cinNo", 1, False)
        TBCinNo.Text = TBCinNo.ToolTip
        GetCurrentIndex()           '記錄儲存當時的DataGrid1頁次與項次
        DisableGrid1LinkBtn()       '設定DataGrid不可被點選

        BtnAddStatus()              '設定新增或修改後可用的鈕
    End Sub

    '點選修改按鈕時把一些按鈕改成可用 
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        DisableGrid1LinkBtn()       '設定DataGrid不可被點選

        ' Edit needs a valid selected row. The status changes only after that check passes.
        If DataGrid1.Items.Count > 0 Then
            '檢查是否已經點選到DataGrid1的一筆資料
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            Me.ViewState("strWorkStatus") = "edit"
            BtnAddStatus()          '設定新增或修改後可用的鈕
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    '取消存檔建時的狀態，同時重新查詢一次資料
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" counts as browse. The grid links are re-enabled and PreRender reloads the
        ' selected record, which discards the typed values.
        Me.ViewState("strWorkStatus") = "cancel"
        Me.ViewState("AddInital") = ""
        DisableGrid1LinkBtn()           '設定DataGrid不可被點選
        BindGrid1Data(0, Nothing, intDefYear, 0, DDLSortStatus.SelectedValue, Nothing, Nothing, Nothing, DDLSortMonth.SelectedValue, Nothing)
        BtnSaveStatus()                 '設定存檔後可使用的按鈕
    End Sub

    '處理所有存檔工作，及檢查輸入資料的合理性
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' Validation returns "OK" or a list of messages. On a failed save the method exits while
        ' the status is still add or edit, so the user's input stays in place for correction.
        Dim strErrorMsg As String

        DisableGrid1LinkBtn()                   '設定/取得DataGrid1的一些屬性
        strErrorMsg = CheckAllInputData()           '檢查所有的輸入欄是否符合輸入規則
        If strErrorMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then  '有帶資料進來的修改模式存檔
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf Me.ViewState("strWorkStatus") = "add" Then '新增模式下存檔
                If UpdateAddData() = "N" Then Exit Sub
                ' The csmNo of the new record is passed to PreRender. After an initial transfer it
                ' is 0, so PreRender skips MoveToCurrentData.
                intAddNo = TBCsmNo.Text                         '傳回新增資料的撥還編號
                ' Resets to page 0 with no selection. CheckGrid1IndexValide later moves the
                ' selection to the first row.
                ClearGrid1Index()                               '清除Grid1的索引
            End If
            ' "save" is treated as browse in PreRender. Clearing AddInital lets later saves run
            ' the full amount checks.
            Me.ViewState("strWorkStatus") = "save"
            Me.ViewState("AddInital") = ""
            BindGrid1Data(0, Nothing, intDefYear, 0, DDLSortStatus.SelectedValue, Nothing, Nothing, Nothing, DDLSortMonth.SelectedValue, Nothing)
        Else
            WebMsgFun.Show(strErrorMsg)                 '顯示輸入資料錯誤的原因
        End If
      
    End Sub

    '點選刪除按鈕後所做的處理
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()                             '執行刪除動作
            ' The row count is taken before the rebind. Deleting the only row on a page after the
            ' first moves back one page, so CurrentPageIndex stays in range.
            If DataGrid1.CurrentPageIndex <> 0 And (DataGrid1.Items.Count = 1) Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            BindGrid1Data(0, Nothing, intDefYear, 0, DDLSortStatus.SelectedValue, Nothing, Nothing, Nothing, DDLSortMonth.SelectedValue, Nothing)
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click

    End Sub

    '列印
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' "Print" is only a status. PreRender handles it as browse.
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

    '把資料由資料庫取出(或只是查詢資料庫)
    Private Sub BindGrid1Data(Optional ByVal parCinNo As Integer = 0, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parStatus As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSortMonth As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        Dim DT As DataTable
        DT = LoadGrid1Data(parCinNo, parCinDate, parCsmYear, parCsmNo, parStatus, parSelectTxt, parWhereTxt, parOrderTxt, , parSortMonth, _
        IIf(XSSHtmlEncode(ddl_Sort.SelectedValue, 0) <> "", "'" + XSSHtmlEncode(ddl_Sort.SelectedValue, 0) + "'", strCsCodeList))   '增加現金類別條件
        DataGrid1.DataSource = DT
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Always queries the default year through GetCashInDT, passing the other filters through in
    ''' order.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parCinNo As Integer = 0, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parStatus As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parSortMonth As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
        '把資料由資料庫取出(或只是查詢資料庫)
        Return GetCashInDT(intDefYear, parCinNo, parCinDate, parCsmYear, parCsmNo, parStatus, parSelectTxt, parWhereTxt, parOrderTxt, parCreateUser, parSortMonth, parCsCode)
    End Function

    '設定Grid Pager的ColumnSpan
    Private Sub DataGrid1_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        '設定Grid Pager的ColSpan
        If e.Item.ItemType = ListItemType.Pager Then
            ' Makes the pager cell span the grid's 8 columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 8)
        End If


    End Sub

    ''' <summary>
    ''' Converts the dates in cells 4 and 9. When both exist, cell 4 shows a range such as d1~d2;
    ''' otherwise it shows whichever date is present.
    ''' </summary>
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            Dim dataCinDate As String
            Dim dataCsmADate As String
            dataCinDate = Trim(WDateToCDate(XSSHtmlEncode(e.Item.Cells(4).Text)))
            dataCsmADate = Trim(WDateToCDate(XSSHtmlEncode(e.Item.Cells(9).Text)))
            If dataCinDate & "" <> "" And dataCsmADate & "" <> "" Then
                e.Item.Cells(4).Text = dataCinDate + "~" + dataCsmADate
            Else
                e.Item.Cells(4).Text = dataCinDate + dataCsmADate
            End If
        End If
    End Sub

    ''' <summary>
    ''' In add, edit or search a click on another row is undone by restoring the row index saved in
    ''' GetCurrentIndex.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If Me.ViewState("strWorkStatus") = "add" Or _
           Me.ViewState("strWorkStatus") = "edit" Or _
           Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Paging is ignored in add, edit or search, so the edited record's row does not move off
    ''' screen.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If Me.ViewState("strWorkStatus") <> "add" AndAlso _
           Me.ViewState("strWorkStatus") <> "edit" AndAlso _
           Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data(0, Nothing, intDefYear, 0, DDLSortStatus.SelectedValue, Nothing, Nothing, Nothing, DDLSortMonth.SelectedValue, Nothing)
        End If
    End Sub

    '記錄目前Grid1所的頁次與項次
    Private Sub GetCurrentIndex()
        ' Read back by DataGrid1_SelectedIndexChanged to pin the selection during edits.
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '清除Grid1的索引
    Private Sub ClearGrid1Index()
        ' SelectedIndex -1 leaves no row selected until the clamp in PreRender runs.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    '設定DataGrid1的Link是否可點選
    Private Sub DisableGrid1LinkBtn()
        ' Each row's first control is treated as the select LinkButton. It is disabled in add,
        ' edit or search and enabled otherwise.
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso _
                   Me.ViewState("strWorkStatus") <> "edit" AndAlso _
                   Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next i
        End With
    End Sub

    '檢查Grid1的SelectedIndex是否大於Grid1的項目數(用來解決有時Grid1Index會超出範圍的問題)
    Private Sub CheckGrid1IndexValide()
        ' Example: with 5 items and SelectedIndex 7, the index becomes 4. An index of -1 becomes
        ' 0. With an empty grid the index also ends at 0, so callers check Items.Count before
        ' indexing.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    '把目前所在的資料點在表格欄上 
    Private Sub GetCurrentData(Optional ByVal parCinNo As Integer = 0, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        ' Reloads one record by its keys, then shows it, or clears the fields when nothing
        ' matches.
        Dim DT As DataTable
        '-----------------------------------------------------------------------------------------------------------------------
        DT = LoadGrid1Data(parCinNo, parCinDate, parCsmYear, parCsmNo, , , parWhereTxt, parOrderTxt, , , _
        parCsCode)   '增加現金類別條件

        With DT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0)) '呼叫Grid顯示非表格欄的資料
            Else
                TxtClear()                   '清空表格欄
            End If
            ' The table is disposed here because only the selected row's values, already copied
            ' into controls, are needed.
            .Dispose() : DT = Nothing
        End With
        '---------------------------------------------------------------------------------------------
    End Sub

    '把指定的資料點在Grid1上
    Private Sub MoveToCurrentData(Optional ByVal parCinNo As Integer = 0, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmNo As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmBatchNo As String = Nothing)
        ' The first query finds the target by csmNo or batch number and reads its MTH column to
        ' choose the month and status filters. A second query then lists the whole filtered month
        ' so the row can be positioned in the grid.
        Dim DT As DataTable

        If parCsmBatchNo <> Nothing Then
            ' Single quotes in the batch number are doubled before it goes into the where text.
            parWhereTxt = " AND csmBatchNo='" + Replace(parCsmBatchNo, "'", "''") + "' "
        End If

        DT = LoadGrid1Data(parCinNo, parCinDate, intDefYear, parCsmNo, , , parWhereTxt, parOrderTxt, , , _
        parCsCode)   '增加現金類別條件
        Dim i, intMTH As Integer
        If DT.Rows.Count > 0 Then
            ' The where text is cleared so the second query returns every row of the month, not
            ' only the match.
            parWhereTxt = ""
            intMTH = Val(DT.Rows(0).Item("MTH") & "")
            ' MTH above 0 selects that month with status 2. Otherwise the default month with
            ' status 1 is used.
            If intMTH > 0 Then
                DDLSortMonth.SelectedValue = intMTH
                DDLSortStatus.SelectedValue = 2
            Else
                DDLSortMonth.SelectedValue = intDefMonth
                DDLSortStatus.SelectedValue = 1
            End If
            DT = LoadGrid1Data(parCinNo, parCinDate, intDefYear, 0, XSSHtmlEncode(DDLSortStatus.SelectedValue), , parWhereTxt, parOrderTxt, , XSSHtmlEncode(DDLSortMonth.SelectedValue), parCsCode)
        End If
        With DT
            If .Rows.Count > 0 Then
                ' Example: a match at row 23 with PageSize 10 gives page 2 and selected index 3.
                ' The grid is bound immediately here, not through BindFlag.
                If parCsmNo > 0 Then '使用請款單號查詢
                    For i = 0 To .Rows.Count - 1
                        If .Rows(i).Item("csmYear") = intDefYear And .Rows(i).Item("csmNo") = parCsmNo Then
                            DataGrid1.DataSource = DT : DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize : DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next i
                ElseIf parCsmBatchNo <> Nothing Then '使用批號查詢
                    ' Same positioning as the csmNo search, matching the year and csmBatchNo
                    ' instead.
                    For i = 0 To .Rows.Count - 1
                        '-----------------------------------------------------------------------------------------------------------------------
                        If .Rows(i).Item("csmYear") = intDefYear And .Rows(i).Item("csmBatchNo") = parCsmBatchNo Then
                            DataGrid1.DataSource = DT : DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize : DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                        '----------------------------------------------------------------------------------------------------------------
                    Next i
                End If
            End If
            .Dispose() : DT = Nothing
        End With
    End Sub

    '把傳入的資料顯示在表格欄上
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        TBCinYear.Text = parRow.Item("cinYear") & ""
        TBCinNo.Text = parRow.Item("cinNo") & ""
        TBCinNo.ToolTip = parRow.Item("cinNo") & ""
        ' Example: 12345 is shown as "12,345". The save and validation code strip the commas again
        ' before Val.
        TBCinMoney.Text = Format(Val(parRow.Item("cinMoney") & ""), "#,0")
        TBCinDate.Text = WDateToCDate(parRow.Item("cinDate") & "")
        TBMemo.Text = parRow.Item("cinMemo") & ""

        TBCsmYear.Text = parRow.Item("csmYear") & ""
        TBCsmNo.Text = parRow.Item("csmNo") & ""
        ' A csCode missing from ddl_cashSort throws, and the selector is left with no selection.
        Try
            '現金控制檔
            ddl_cashSort.SelectedValue = parRow.Item("csCode") & ""
        Catch ex As Exception
            ddl_cashSort.SelectedIndex = -1
        End Try
    End Sub

    '檢查所有輸入欄位之資料是否符合基本規則
    Private Function CheckAllInputData()
        ' Collects every problem, joined by line breaks, and returns "OK" only when none were
        ' found.
        Dim strErrorMsg As String
        Dim blnErrorFlag As Boolean = False
        '檢查日期是否輸入正確
        If Trim(TBCinDate.Text) <> "" Then
            ' The date is checked only when one was typed. An empty date passes this check.
            If StrToDate(TBCinDate.Text) Is Nothing Then
                If strErrorMsg <> "" Then strErrorMsg = strErrorMsg + vbCrLf
                strErrorMsg = strErrorMsg + "請示日期日期格式錯誤。"
            End If
        End If

        ' Initial transfers have no source row, so both amount checks are skipped.
        If ViewState("AddInital") <> "AddInital" Then   '新增期初撥入不需檢查
            '檢查撥入金額是否合理-------------------------------------------------------------------
            '1.撥入金額 > 請撥還金額
            '2.撥入金額批號為已撥入的不可新增
            Dim dblMoney As Double    '撥還金額
            Dim dblCinMoney As Double '撥入金額

            ' Example: a row amount of "10,000" becomes 10000. A cash-in of 12000 then fails,
            ' while a row amount of 0 skips the comparison. This check relies on a valid
            ' SelectedIndex.
            dblMoney = Val(Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(6).Text, ",", ""))       '撥還金額
            dblCinMoney = Val(Replace(TBCinMoney.Text, ",", ""))    '撥入金額

            '1.撥入金額 > 請撥還金額
            If dblMoney > 0 Then
                If dblMoney < dblCinMoney Then
                    If strErrorMsg <> "" Then strErrorMsg = strErrorMsg + vbCrLf
                    strErrorMsg = strErrorMsg + "撥入金額$" + TBCinMoney.Text + " 不得大於撥還金額$" + DataGrid1.Items(DataGrid1.SelectedIndex).Cells(6).Text + "。"
                End If
            End If

            ' Only in add mode: any existing status "2" cash-in for the selected row's csmNo in
            ' the default year blocks a second cash-in.
            If Me.ViewState("strWorkStatus") = "add" Then
                '2.撥入金額批號為已撥入的不可新增
                Dim objDT As DataTable

                '檢查該筆批號是否為已撥入
                objDT = DB.Cash.DAT.ActCashDT.GetCashInDT(intDefYear, , , intDefYear, Val(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), "2")
                If objDT.Rows.Count > 0 Then    '有撥入的資料
                    If strErrorMsg <> "" Then strErrorMsg = strErrorMsg + vbCrLf
                    strErrorMsg = strErrorMsg + "該撥還批號已撥入，無法再新增撥入。"
                End If
            End If
        End If
        '---------------------------------------------------------------------------------------------

        '傳回結果
        If strErrorMsg = "" Then
            strErrorMsg = "OK"
        End If
        Return strErrorMsg
    End Function

    '所有刪除的動作都在此函式
    Private Function UpdateDeleteData() As String
        ' The cash-in delete runs under this transaction and commits only if no exception occurs.
        ' Closing the connection with an uncommitted transaction rolls it back.
        Dim objCmd As SqlCommand, objTrans As SqlTransaction, objCn As SqlConnection         'NEW SQL Command物件
        objCn = NewConn() : objCn.Open() : objCmd = objCn.CreateCommand
        objCmd.CommandType = CommandType.Text   '設定command type為純SQL語法
        objTrans = objCn.BeginTransaction : objCmd.Connection = objCn : objCmd.Transaction = objTrans '設定所撥入的sql connection

        With objCmd
            Try
                '刪除撥入資料
                DB.Cash.DAT.BaseCash.DeleteCashInData(intDefYear, TBCinNo.ToolTip, , objCmd, objTrans)
                '刪除單號檔
                DeleteCashOrderNoData(ddl_cashSort.SelectedValue, "2", "0", intDefYear, TBCinNo.ToolTip)
                objTrans.Commit()
                UpdateDeleteData = "Y"
            Catch Exp As Exception 'ERROR
                WebMsgFun.Show(Exp.Message)
                UpdateDeleteData = "N"
            Finally
                objCmd.Dispose() : objCn.Close() : objCn.Dispose()
            End Try
        End With
    End Function

    '所有修改的動作都在此函式
    Private Function UpdateEditData() As String
        ' Updates the record keyed by the default year and the ToolTip cinNo. Returns "Y" after
        ' commit, or "N" after showing the error.
        Dim objCmd As SqlCommand, objTrans As SqlTransaction, objCn As SqlConnection         'NEW SQL Command物件
        objCn = NewConn() : objCn.Open() : objCmd = objCn.CreateCommand
        objCmd.CommandType = CommandType.Text   '設定command type為純SQL語法
        objTrans = objCn.BeginTransaction : objCmd.Connection = objCn : objCmd.Transaction = objTrans '設定所撥入的sql connection

        With objCmd
            Dim intCinYear As Integer       '撥入年度
            Dim intCinNo As Integer         '撥入編號
            Dim intCsmYear As Integer       '撥還年度
            Dim intCsmNo As Integer         '撥還編號
            Dim strCinDate As String        '撥入日期
            Dim dblCinMoney As Double       '撥入金額
            Dim strCinMemo As String        '撥入摘要
            Try
                intCinYear = intDefYear
                ' The ToolTip, not the text box, is the key source, so a changed display number
                ' cannot redirect the update.
                intCinNo = TBCinNo.ToolTip
                intCsmYear = Val(TBCsmYear.Text)
                intCsmNo = Val(TBCsmNo.Text)
                strCinDate = TBCinDate.Text
                ' Commas from the "#,0" display format are removed before conversion.
                dblCinMoney = Val(Replace(TBCinMoney.Text, ",", ""))
                strCinMemo = TBMemo.Text
                ' 更新撥入資料
                BaseCash.EditCashInData(intCinYear, intCinNo, intCsmYear, intCsmNo, strCinDate, dblCinMoney, strCinMemo, , , , strLoginUserName, _
                , objTrans)
                objTrans.Commit()             'SQL transaction commit
                UpdateEditData = "Y"
            Catch Exp As Exception 'ERROR
                WebMsgFun.Show(Exp.Message)
                UpdateEditData = "N"
            Finally
                objCmd.Dispose() : objCn.Close() : objCn.Dispose()
            End Try
        End With
    End Function

    '所有新增的動作都在此函式
    Private Function UpdateAddData()
        ' Inserts the cash-in and then its order-number record in one transaction. It commits only
        ' when both inserts return "Y"; otherwise it returns "N" and closing the connection rolls
        ' back.
        Dim objCmd As SqlCommand, objTrans As SqlTransaction, objCn As SqlConnection         'NEW SQL Command物件
        objCn = NewConn() : objCn.Open() : objCmd = objCn.CreateCommand
        objCmd.CommandType = CommandType.Text   '設定command type為純SQL語法
        objTrans = objCn.BeginTransaction : objCmd.Connection = objCn : objCmd.Transaction = objTrans '設定所撥入的sql connection

        With objCmd
            Dim intCinYear As Integer       '撥入年度
            Dim intCinNo As Integer         '撥入編號
            Dim intCsmYear As Integer       '撥還年度
            Dim intCsmNo As Integer         '撥還編號
            Dim strCinDate As String        '撥入日期
            Dim dblCinMoney As Double       '撥入金額
            Dim strCinMemo As String        '撥入摘要
            Dim strCreateUser As String     '建檔人員
            Dim strUpdateUser As String     '更新人員

            Try
                ' "N" is preset so that any return path without a commit reports failure.
                UpdateAddData = "N"
                intCinYear = intDefYear
                intCinNo = TBCinNo.ToolTip
                intCsmYear = TBCsmYear.Text
                intCsmNo = TBCsmNo.Text
                strCinDate = TBCinDate.Text
                dblCinMoney = Val(Replace(TBCinMoney.Text, ",", ""))
                strCinMemo = TBMemo.Text

                strCreateUser = strLoginUserName
                strUpdateUser = strLoginUserName

                If InsertCashInData(intCinYear, intCinNo, intCsmYear, intCsmNo, strCinDate, dblCinMoney, strCinMemo, , strCreateUser, , _
                                    strUpdateUser, , objTrans) = "Y" Then
                    Dim intOrderNo As Integer '單號
                    ' The next order number is taken for the default user, default year and
                    ' selected class.
                    intOrderNo = GetMaxCnOrderNoData("2", "0", strDefUserName, intDefYear, ddl_cashSort.SelectedValue)
                    If InsertCashOrderNoData(ddl_cashSort.SelectedValue, "2", "0", TBCinNo.ToolTip, intDefYear, intOrderNo, , , objCn, objTrans) = "Y" Then
                        objTrans.Commit()             'SQL transaction commit
                        UpdateAddData = "Y"
                    End If
                End If
            Catch Exp As Exception
                WebMsgFun.Show(Exp.Message)
                UpdateAddData = "N"
            Finally
                objCmd.Dispose() : objCn.Close() : objCn.Dispose()
            End Try
        End With
    End Function

    '搜尋執行完後由文字輸入欄傳入資料即若直接在下拉式選單改變時執行
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(, , , Nothing, , strCsCodeList, XSSHtmlEncode(TBSearchSql.Text, 0))
        End If
        TBSearchSql.Text = "尋找撥還編號"
    End Sub

    ''' <summary>
    ''' Each filter change re-queries with all three filters and resets to page 0 with no selection.
    ''' PreRender then selects the first row.
    ''' </summary>
    Protected Sub DDLSortStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortStatus.SelectedIndexChanged
        '由傳入條件取 DataGrid1 的資料
        BindGrid1Data(0, Nothing, intDefYear, 0, XSSHtmlEncode(DDLSortStatus.SelectedValue, 0), _
                      Nothing, Nothing, Nothing, XSSHtmlEncode(DDLSortMonth.SelectedValue, 0), XSSHtmlEncode(ddl_Sort.SelectedValue, 0))

        DataGrid1.CurrentPageIndex = 0 : DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Same refresh as the status filter, triggered by a month change.
    ''' </summary>
    Private Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        '由傳入條件取 DataGrid1 的資料
        BindGrid1Data(0, Nothing, intDefYear, 0, XSSHtmlEncode(DDLSortStatus.SelectedValue, 0), _
                      Nothing, Nothing, Nothing, XSSHtmlEncode(DDLSortMonth.SelectedValue, 0), XSSHtmlEncode(ddl_Sort.SelectedValue, 0))   '增加條件資金來源& 用途類別
        DataGrid1.CurrentPageIndex = 0 : DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Same refresh for a class change. BindGrid1Data takes the class filter from ddl_Sort itself.
    ''' </summary>
    Private Sub ddl_Sort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_Sort.SelectedIndexChanged
        '由傳入條件取 DataGrid1 的資料
        BindGrid1Data(0, Nothing, intDefYear, 0, XSSHtmlEncode(DDLSortStatus.SelectedValue, 0), _
                      Nothing, Nothing, Nothing, XSSHtmlEncode(DDLSortMonth.SelectedValue, 0), XSSHtmlEncode(ddl_Sort.SelectedValue, 0))   '增加條件資金來源& 用途類別
        DataGrid1.CurrentPageIndex = 0 : DataGrid1.SelectedIndex = -1
    End Sub

End Class
