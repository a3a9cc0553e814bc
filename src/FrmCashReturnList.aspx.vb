' Prepares a cash-return listing page. At init it defines the columns of two in-memory tables. On
' each load it checks the session and menu permission, parses the menu's mode settings, and
' derives the cash kind, mode flag and user code list into page fields. The dropdown binders read
' those fields and choose their data source by the mode flag ("2", "4" or "5"), so Page_Load must
' set them first. On the first request it binds the sort, sort-list and roster lists in that
' order, then the first grid.
Imports System.Data.SqlClient
Imports System.Data
Imports ToolsFun
Imports ToolsFun.WebDataGridFun
Imports ToolsFun.TDate
Imports DB.SystemData
Imports DB.LANROTORAct.DAT
Imports DB.Cash
Imports DB.Cash.DAT.CashKind
Imports DB.Cash.DAT.CtrlSet
Imports BIZ.Cash
Imports DB.ActToOldAcc

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page


#Region "LocalVarible"


    ''' <summary>
    ''' InitComplete fires before Load, so both tables have their columns before any grid binding.
    ''' Columns added without a type hold String values; only FK_DetailNo is typed Int32, so it
    ''' compares and sorts numerically.
    ''' </summary>
    Private Sub FrmCashReturn_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        '建立primary key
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
        objGrid2DT.Columns.Add("acmNoPrv") '原單號
        objGrid2DT.Columns.Add("acvMoney")
        objGrid2DT.Columns.Add("FK_DetailNo", Type.GetType("System.Int32"))
        objGrid2DT.Columns.Add("FK_VisaNo")  '核章
        objGrid2DT.Columns.Add("csmPassFlag")  '審核
        objGrid2DT.Columns.Add("csmUnitPassFlag") '審核(會計)
        objGrid2DT.Columns.Add("csmRejectCause")
        objGrid2DT.Columns.Add("csmUnitRejectCause")
        objGrid2DT.Columns.Add("csmReturnFlag") '退件
        objGrid2DT.Columns.Add("csmUnitReturnFlag") '退件(會計)
        objGrid2DT.Columns.Add("CheckedFlag") '是否已挑選
        objGrid2DT.Columns.Add("acpPayNo1")
        objGrid2DT.Columns.Add("acvSubNo1")
        objGrid2DT.Columns.Add("tmp")

        ' This table keeps only the year/number keys of the record and the payment, together with
        ' a group number.
        With objDT_KeyAndGroupNo
            .Columns.Add("acmYear")
            .Columns.Add("acmNo")
            .Columns.Add("acpPayYear")
            .Columns.Add("acpPayNo")
            .Columns.Add("acpGroupNo")
        End With

    End Sub

    ''' <summary>
    ''' A missing MenuID, or a menu record with no PK_MnuNo, shows a message and ends the response,
    ''' so nothing below runs for that request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        BasicData.CheckSession(Me, Session("Default_UserName"), DB.LSBAct.DAT.UserLevelEnum.AppUser)
        ' Session values are copied into page fields on every request, postbacks included, so
        ' event handlers always see the current default user, unit and period.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        ''add 960307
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

        Dim strMenuID, strModeAry() As String
        Dim intIndex As Integer
        Dim objSortmnu As SortedList

        strMenuID = Request.QueryString("MenuID")
        If strMenuID <> Nothing Then
            objSortmnu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)

            If objSortmnu("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is an &-separated list of key=value pairs. For example,
                ' "mod=4&csmKind=3&point=1" gives strModFlag "4", strCsmKind "3" and strCskStatus
                ' "1". Keys not tested below are ignored.
                strModeAry = Split(objSortmnu("mnuMode") & "", "&")
                For intIndex = 0 To UBound(strModeAry)
                    ' The keys mod, csmKind and AutoPass match regardless of case, while
                    ' UnitFilter, point and myself must match exactly.
                    If LCase(Split(strModeAry(intIndex), "=")(0)) = "mod" Then
                        '子單元狀態   1 = 申請 2 = 査詢 3 = 匯款 4 = Sort回傳 5 = 出納付款
                        strModFlag = Split(strModeAry(intIndex), "=")(1)
                    ElseIf LCase(Split(strModeAry(intIndex), "=")(0)) = LCase("csmKind") Then
                        strCsmKind = Split(strModeAry(intIndex), "=")(1)
                    ElseIf LCase(Split(strModeAry(intIndex), "=")(0)) = LCase("AutoPass") Then
                        strAutoPass = Split(strModeAry(intIndex), "=")(1)
                    ElseIf Split(strModeAry(intIndex), "=")(0) = "UnitFilter" Then
                        strUnitFilter = Split(strModeAry(intIndex), "=")(1)
                    ElseIf Split(strModeAry(intIndex), "=")(0) = "point" Then
                        strCskStatus = Split(strModeAry(intIndex), "=")(1)
                    ElseIf Split(strModeAry(intIndex), "=")(0) = "myself" Then
                        strMyself = Split(strModeAry(intIndex), "=")(1)
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' This is built before the default below, so a menu with an empty csmKind gives the
        ' script ''.
        ibtnSearchAcmWordNum.Attributes.Add("onclick", "OpenSearchMore('" + strCsmKind + "');")

        ' When csmKind is absent, kind "0" is used, and that value goes to the hidden text box and
        ' every lookup below.
        If strCsmKind = "" Then
            strCsmKind = "0"
        End If
        txt_csmKind.Text = strCsmKind
        txt_Point.Text = strCskStatus
        ''舊資料傳送路徑
        If strCsmKind = "0" And strModFlag <> "2" And strModFlag <> "5" Then
            ' The old-data path is set only for kind "0" outside query mode (2) and
            ' cashier-payment mode (5); otherwise it is blank.
            strShowCashPath = "FrmShowCash.aspx"
        Else
            strShowCashPath = ""
        End If
        Dim objDT_cs As DataTable
        ' These lookups run on every request, postbacks included, so the kind and user tables are
        ' reloaded each time.
        objCashKindDT = GetCashKindDT(strCsmKind, , strDefUserName, , , , strModFlag)
        objDT_CashKindUser = GetCashKindUserDT(strCsmKind, strDefUserName)
        '==以上為類別，以下為使用者相關
        objDT_CashKindPassUser = GetCashSortUserDT(, strCsmKind, strDefUserName)
        objDT_cs = GetCashCsDT(strCsmKind)
        ' tmpUserList is empty in query mode and built from the pass-user table in mode 5. In
        ' other modes it is built from the kind-user table only when the kind has sort rows;
        ' SortFlag records which case applied.
        If strModFlag = "2" Then
            tmpUserList = ""
        Else
            If strModFlag = "5" Then
                tmpUserList = GetCsCodeListData(objDT_CashKindPassUser)
            Else
                If objDT_cs.Rows.Count > 0 Then
                    SortFlag = True
                    tmpUserList = GetCsCodeListData(objDT_CashKindUser)
                Else
                    SortFlag = False
                    tmpUserList = ""
                End If
            End If
        End If
        ' Dropdowns and the first grid are bound only on the first request, so postbacks keep the
        ' user's selections.
        If Not IsPostBack Then
            ' The session month is used directly as the item index of the month list.
            DDLSortMonth.SelectedIndex = intDefMonth

            ' Deleting needs two confirmations; cancelling either one returns false and stops the
            ' postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            BindDDLSortData()
            ' The sort list must be bound before the roster, because in modes 4 and 2 the roster
            ' query is filtered by ddl_SortList.SelectedValue.
            BindDDLSortListData()
            BindDDLRosterData()

            ' The first grid bind receives the user code list worked out above.
            BindGrid1Data(0, , , 0, , , , , , tmpUserList)
            ' The myself setting presets this checkbox only on the first request; after that the
            ' user's own choice is kept.
            If strMyself = "1" Then
                cbCskUser.Checked = True
            Else
                cbCskUser.Checked = False
            End If

        End If
        '==================================================
        '若為會計系統時設定審核revert欄位是否有係
        If strCskStatus = "1" Then
            ' Visibility is set again on every request, so it follows the menu's point setting
            ' after postbacks too.
            CBAccUnitPassFlag.Visible = True
        Else
            CBAccUnitPassFlag.Visible = False
        End If
    End Sub

#End Region

#Region "function"

#Region "Bind DropDownList"

    ''' <summary>
    ''' In mode 4 the sorts are narrowed to the current user only when tmpUserList is non-empty.
    ''' Mode 5 uses the pass-user table and mode 2 shows every sort of the kind. Other modes assign
    ''' no data source here.
    ''' </summary>
    Public Sub BindDDLSortData()
        Select Case strModFlag
            Case "4" '初次上傳會計系統作業時的Sort設定者是排序承辦人員(initGroupNo) 
                ddl_Sort.DataSource = GetCashCsDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName))
            Case "5" '流程完之後的出納付款階段須判斷sort是否有子名單
                ddl_Sort.DataSource = objDT_CashKindPassUser
            Case "2"  '查詢設定不是限制是登入者設的哦~~~
                'procStep=5(流程完之後判斷自己全部可看部分也可傳送) 此時為出納付款階段
                ddl_Sort.DataSource = GetCashCsDT(strCsmKind)
        End Select
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        ' A blank "..." entry with value "" is inserted first only when there is more than one
        ' choice, so a single sort stays selected.
        If ddl_Sort.Items.Count > 1 Then WebDDListFun.AddItem(ddl_Sort.Items, "", "...", 0)

    End Sub

    ''' <summary>
    ''' Uses the same sources as the sort dropdown but adds no blank entry, so when items exist the
    ''' first real sort is selected, and the roster binder filters by it.
    ''' </summary>
    Public Sub BindDDLSortListData()
        Select Case strModFlag
            Case "4" '初次上傳會計系統作業時的Sort設定者是排序承辦人員(initGroupNo) 
                ddl_SortList.DataSource = GetCashCsDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName))
            Case "5" '流程完之後的出納付款階段須判斷sort是否有子名單
                ddl_SortList.DataSource = objDT_CashKindPassUser
            Case "2"  '查詢設定不是限制是登入者設的哦~~~
                'procStep=5(流程完之後判斷自己全部可看部分也可傳送) 此時為出納付款階段
                ddl_SortList.DataSource = GetCashCsDT(strCsmKind)
        End Select
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()
    End Sub

    ''' <summary>
    ''' Modes 4 and 2 filter rosters by the selected sort-list code, and mode 4 also by the current
    ''' user when tmpUserList is non-empty. Mode 5 lists the whole roster.
    ''' </summary>
    Public Sub BindDDLRosterData()
        Select Case strModFlag
            Case "4" '初次上傳會計系統作業時的Sort設定者是排序承辦人員(initGroupNo) 
                ddl_cashRoster.DataSource = GetCashCrDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName), , , , , , , ddl_SortList.SelectedValue)
            Case "5" '流程完之後的出納付款階段不須判斷sort是否有子名單
                ddl_cashRoster.DataSource = GetCashRosterDT(, , , )
            Case "2"  '查詢設定不是限制是登入者設的哦~~~
                'procStep=5(流程完之後判斷自己全部可看部分也可傳送) 此時為出納付款階段
                ddl_cashRoster.DataSource = GetCashCrDT(strCsmKind, , , , , , , , ddl_SortList.SelectedValue)
        End Select
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()
    End Sub

    ''' <summary>
    ''' Rebinds roster and sort together. Unlike the separate binders, mode 4 narrows by
    ''' strCsCodeList rather than tmpUserList and takes sorts from the kind-user table. Mode 2 pairs
    ''' the full sort table with the full roster.
    ''' </summary>
    Public Sub BindDDLControlData()
        Select Case strModFlag
            Case "4" '初次上傳會計系統作業時的Sort設定者是排序承辦人員(initGroupNo) 
                ddl_cashRoster.DataSource = GetCashCrDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
                ddl_Sort.DataSource = objDT_CashKindUser
            Case "5" '流程完之後的出納付款階段不須判斷sort是否有子名單
                ddl_cashRoster.DataSource = GetCashRosterDT(, , , )
                ddl_Sort.DataSource = objDT_CashKindPassUser
            Case "2"  '查詢設定不是限制是登入者設的哦~~~
                'procStep=5(流程完之後判斷自己全部可看部分也可傳送) 此時為出納付款階段
                Dim dt As DataTable
                dt = GetCashSortDT()
                ddl_cashRoster.DataSource = GetCashRosterDT(, , , )
                ddl_Sort.DataSource = dt
        End Select
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        ' Uses the same blank-entry rule as the sort dropdown binder: added only when more than
        ' one sort is listed.
        If ddl_Sort.Items.Count > 1 Then WebDDListFun.AddItem(ddl_Sort.Items, "", "...", 0)
    End Sub

#End Region

#End Region


End Class
