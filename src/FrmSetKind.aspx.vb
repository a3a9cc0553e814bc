Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports InformationSecurityDefense.Defense_XSS
Imports ToolsFun

Public Class FrmSetKind
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ddl_cskUser As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_Roster As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_Sort As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txt_csuUnit As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnOpenUnit As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents rb_UnitPassFlag As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents txt_cupCskUser As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnOpenUser As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btn_new As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_edit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_delete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_update As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_cancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents text_goto As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents grid_Main As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents li_gridCnt As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ddl_default_month As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlKind As Global.System.Web.UI.WebControls.DropDownList

    Dim strCsmKind As String
    Dim BindFlag As Boolean
    Dim intDefYear As Integer
    Dim intDefMonth As Integer

    Public objCn As SqlClient.SqlConnection

    ''' <summary>
    ''' Runs on every request, because strCsmKind is not kept in ViewState and must be rebuilt
    ''' before any handler uses it; only the first request binds the lists and the grid.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The session year is stored 1911 less than the calendar year; GetBasicDataStopDate adds
        ' 1911 back when it builds the department cut-off date.
        intDefYear = CInt(Session.Item("Default_Year"))
        intDefMonth = CInt(Session.Item("Default_Month"))

        '--判斷GridPower權限開放--
        Dim MyNodeMenuID As String = Request.QueryString("MenuID")
        ' A missing MenuID ends the response here, so no handler below runs without one.
        If MyNodeMenuID = Nothing Then
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        Else
            Dim parMnuNo As String = MyNodeMenuID
            Dim MyDTs As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(parMnuNo)
            ' The menu lookup returns a SortedList; an empty PK_MnuNo means the menu is not found,
            ' and the request stops the same way as a missing MenuID.
            If MyDTs("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                '"&mnuMode=csmKind=?&mnuPage=FrmSetKind.aspx"
                Dim mnuModeParams() As String = Split(MyDTs("mnuMode") & "", "&")
                ' Scans the menu's mode string for a csmKind pair, ignoring case. For example,
                ' "csmKind=1&mnuPage=FrmSetKind.aspx" splits into "csmKind=1" and
                ' "mnuPage=FrmSetKind.aspx", and the first gives strCsmKind = "1". A later
                ' matching pair overwrites an earlier one.
                For iK As Integer = 0 To UBound(mnuModeParams)
                    If LCase(Split(mnuModeParams(iK), "=")(0)) = LCase("csmKind") Then
                        strCsmKind = Split(mnuModeParams(iK), "=")(1)
                    End If
                Next
            End If
        End If
        ' When the menu gives no kind, a postback takes the kind from ddlKind instead, so
        ' ddlKind_SelectedIndexChanged and the save handlers work with the kind the user chose.
        If strCsmKind = "" And IsPostBack Then strCsmKind = ddlKind.SelectedValue
        '====================================================
        If Not IsPostBack Then
            BindDDLControlData()
            Call Initialize()
            set_Butten(grid_Main, "DEF")
            BindGrid()
        End If
    End Sub
    ''' <summary>
    ''' Fills the three editor lists and fixes ddlKind. It must run before Initialize and BindGrid,
    ''' because BindGrid reads strCsmKind, which may be set at the end of this method.
    ''' </summary>
    Sub BindDDLControlData()
        Dim dtPerson As DataTable = DB.Cash.DAT.CashKind.GetPersonDT()
        ddl_cskUser.DataSource = dtPerson
        ddl_cskUser.DataTextField = "usrName"
        ' Name serves as both text and value, so get_Selected can match a row's lab_cskUser text
        ' directly against the list values.
        ddl_cskUser.DataValueField = "usrName"
        ddl_cskUser.DataBind()
        Dim dtSort As DataTable = DB.Cash.DAT.CtrlSet.GetCashSortDT()
        ddl_Sort.DataSource = dtSort
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        Dim dtRoster As DataTable = DB.Cash.DAT.CtrlSet.GetCashRosterDT()
        ddl_Roster.DataSource = dtRoster
        ddl_Roster.DataTextField = "crName"
        ddl_Roster.DataValueField = "crCode"
        ddl_Roster.DataBind()

        Dim strKindName As String = ""
        Select Case strCsmKind
            Case "0"
                strKindName = "零用金"
            Case "1"
                strKindName = "電子支付"
            Case "2"
                strKindName = "支付廠商"
        End Select
        ' With a kind from the menu, ddlKind is cut down to that one item, so the user cannot
        ' switch kinds. The name comes from the Select Case above, and any code other than 0, 1 or
        ' 2 gets an empty name.
        If strCsmKind <> "" Then
            ddlKind.Items.Clear()
            ToolsFun.WebDDListFun.AddItem(ddlKind.Items, strCsmKind, strKindName)
            ddlKind.SelectedValue = strCsmKind
        End If
        ' Without a menu kind, the kind falls back to whatever ddlKind selects on first load.
        If strCsmKind = "" Then strCsmKind = ddlKind.SelectedValue

    End Sub

    ''' <summary>
    ''' Setting SelectedIndex to -1 clears each list's selection, so the lists show their first item
    ''' again before a new entry or after a save or delete.
    ''' </summary>
    Sub Initialize()
        ddl_cskUser.SelectedIndex = -1
        ddl_Sort.SelectedIndex = -1
        ddl_Roster.SelectedIndex = -1
    End Sub
#Region "DataGrid 設定開始"
    ''' <summary>
    ''' Loads rows for the current kind and applies the sort kept in ViewState, which SortCommand
    ''' and text_goto set. It then binds the grid and updates the row-count text.
    ''' </summary>
    Sub BindGrid()
        Dim dtGrid As DataTable
        dtGrid = LoadGridMainData(strCsmKind)
        Dim dvGrid As DataView = dtGrid.DefaultView
        dvGrid.Sort = XSSHtmlEncode(Me.ViewState("SortField")) & ""
        grid_Main.DataSource = dvGrid
        ' Steps back one page when the current page would be empty. For example, page index 3 with
        ' PageSize 10 and 30 rows left gives 30 <= 30, so the grid moves to page 2.
        If grid_Main.CurrentPageIndex <> 0 And dvGrid.Count <= grid_Main.CurrentPageIndex * grid_Main.PageSize Then
            grid_Main.CurrentPageIndex -= 1
        End If
        Try
            grid_Main.DataBind()
            li_gridCnt.Text = "共 " & dvGrid.Count & " 筆資料｜"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the data source without binding; BindFlag makes FrmSetKind_PreRender do the DataBind
    ''' later in the same request.
    ''' </summary>
    Private Sub BindGridMainData(Optional ByVal parCsmKind As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dtGrid As DataTable
        dtGrid = LoadGridMainData(parCsmKind, parSelectTxt, parWhereTxt, parOrderTxt)
        grid_Main.DataSource = dtGrid
        BindFlag = True
    End Sub
    Private Function LoadGridMainData(Optional ByVal parCsmKind As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim dtGrid As DataTable
        ' The Select Case has only Case Else, so every kind value, including Nothing, takes the
        ' same GetCashKindUserDT query.
        Select Case parCsmKind
            Case Else
                dtGrid = DB.Cash.DAT.CtrlSet.GetCashKindUserDT(parCsmKind)
        End Select
        Return dtGrid
    End Function
    Private Sub FrmSetKind_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Binds only when BindGridMainData asked for it, and clears the flag so later renders do
        ' not bind again.
        If BindFlag Then
            grid_Main.DataBind()
            BindFlag = False
        End If
    End Sub
    ''' <summary>
    ''' Kept in ViewState so insert mode survives postbacks between btn_new and btn_update or
    ''' btn_cancel. When nothing is stored, it reads as False.
    ''' </summary>
    Public Property AddingNew() As Boolean
        Get
            Dim obj As Object = Me.ViewState("AddingNew")
            If obj Is Nothing Then
                Return False
            Else
                Return CType(obj, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("AddingNew") = Value
        End Set
    End Property
    ''' <summary>
    ''' Handles a row's check box. The row index comes from the check box's DataGridItem; if that
    ''' fails, it comes from a number held in the box's CssClass, and Val gives 0 for non-numeric
    ''' text.
    ''' </summary>
    Protected Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            grid_Main.SelectedIndex = sender.NamingContainer.ItemIndex
        Catch ex As Exception
            grid_Main.SelectedIndex = CInt(Val(sender.CssClass))
        End Try

        Try
            ' The grid is two naming containers up from the check box. The fallback passes
            ' grid_Main directly, so the late-bound sender.Items and SelectedIndex still resolve.
            grid_Main_SelectedIndexChanged(sender.NamingContainer.NamingContainer, Nothing)
        Catch ex As Exception
            grid_Main_SelectedIndexChanged(grid_Main, Nothing)
        End Try
        ' Switches to selected mode, then copies the chosen row into the editor lists through
        ' get_Selected.
        set_Butten(grid_Main, "SEL")
        get_Selected()
        Me.AddingNew = False
    End Sub
    Private Sub grid_Main_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_Main.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            Dim cell As TableCell = CType(e.Item.Controls(0), TableCell)
            ' Makes the pager cell span five columns.
            cell.Attributes.Add("colspan", 5)
        End If
    End Sub
    Private Sub grid_Main_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid_Main.PageIndexChanged
        ' An enabled update button means a record is being added or edited, so paging is ignored
        ' until that record is saved or cancelled.
        If btn_update.Enabled Then Return
        source.CurrentPageIndex = e.NewPageIndex
        Call BindGrid()
        Try
            ' N2S selects the first row of the new page and loads it into the editors. If that
            ' fails, the buttons fall back to the default state.
            set_Butten(grid_Main, "N2S")
        Catch
            set_Butten(grid_Main, "DEF")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the row check boxes in step with the grid selection: only the row whose ItemIndex
    ''' equals SelectedIndex is checked.
    ''' </summary>
    Private Sub grid_Main_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grid_Main.SelectedIndexChanged
        Dim gi As DataGridItem
        Dim gi_cb As CheckBox
        For Each gi In sender.Items
            gi_cb = CType(gi.Cells(0).FindControl("CheckBox1"), CheckBox)
            gi_cb.Checked = IIf(gi.ItemIndex = sender.SelectedIndex, True, False)
        Next
    End Sub
    ''' <summary>
    ''' The user list opens only while adding. When editing, it keeps the loaded row's user, which
    ''' is the value that update and delete send with strCsmKind. The other two lists follow
    ''' thisStatus.
    ''' </summary>
    Sub set_Editable(ByVal thisStatus As Boolean)
        If Me.ViewState("AddingNew") = True Then
            ddl_cskUser.Enabled = True
        Else
            ddl_cskUser.Enabled = False
        End If
        ddl_Sort.Enabled = thisStatus
        ddl_Roster.Enabled = thisStatus

    End Sub
    ''' <summary>
    ''' Sets the button and editor state for one UI transition. DEF, S2D and N2C mean the page is
    ''' idle; NEW and S2E mean editing; SEL, N2S, E2S and E2C mean a row is selected. Any other mode
    ''' string changes nothing.
    ''' </summary>
    Sub set_Butten(ByRef thisGrid As DataGrid, ByVal thisMode As String)
        Select Case thisMode
            Case "DEF", "S2D", "N2C" '載入時
                btn_new.Enabled = True

                btn_edit.Enabled = False
                btn_delete.Enabled = False
                btn_update.Enabled = False
                btn_cancel.Enabled = False

                ' In the idle states, every editor list is locked and no row is checked.
                ddl_cskUser.Enabled = False
                ddl_Sort.Enabled = False
                ddl_Roster.Enabled = False
                Try
                    set_CheckBox(thisGrid, "CheckBox1", -1)
                Catch ex As Exception
                End Try
                Exit Sub
            ' The editing states leave the list enabling to set_Editable, which the callers run
            ' right after this. That call reads AddingNew, so AddingNew must already be set.
            Case "NEW", "S2E"
                btn_new.Enabled = False

                btn_edit.Enabled = False
                btn_delete.Enabled = False
                btn_update.Enabled = True
                btn_cancel.Enabled = True

                Try
                    Select Case thisMode
                        Case "NEW"
                            set_CheckBox(thisGrid, "CheckBox1", -1)
                        Case "S2E"
                            ' Assigning SelectedIndex to itself keeps the current row selected
                            ' while its fields are edited.
                            thisGrid.SelectedIndex = thisGrid.SelectedIndex
                    End Select
                Catch ex As Exception
                    set_CheckBox(thisGrid, "CheckBox1", -1)
                End Try
                Exit Sub
            Case "SEL", "N2S", "E2S", "E2C"
                btn_new.Enabled = True

                btn_edit.Enabled = True
                btn_delete.Enabled = True
                btn_update.Enabled = False
                btn_cancel.Enabled = False

                ddl_cskUser.Enabled = False
                ddl_Sort.Enabled = False
                ddl_Roster.Enabled = False
                Try
                    Select Case thisMode
                        Case "SEL", "E2S", "E2C"
                            thisGrid.SelectedIndex = thisGrid.SelectedIndex
                        Case "N2S"
                            ' After a new record is saved, the first row is selected.
                            set_CheckBox(thisGrid, "CheckBox1", 0)
                        Case Else

                    End Select
                    ' In every selected mode except SEL, the row is re-checked and its values are
                    ' loaded back into the lists through autoRead. SEL skips this because
                    ' CheckBox1_CheckedChanged calls get_Selected itself.
                    If thisMode <> "SEL" Then set_CheckBox(thisGrid, "CheckBox1", thisGrid.SelectedIndex, True)
                Catch ex As Exception
                    ' Any failure, for example a grid with no rows, falls back to no selection.
                    set_CheckBox(thisGrid, "CheckBox1", -1)
                End Try
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Selects row cbIndex and checks only that row's box. An index of -1 clears every box. With
    ''' autoRead, the row is also copied into the editor lists.
    ''' </summary>
    Sub set_CheckBox(ByVal DG As DataGrid, ByVal cbName As String, ByVal cbIndex As Integer, Optional ByVal autoRead As Boolean = False)
        Dim gi As DataGridItem
        Dim gi_cb As CheckBox
        ' SelectedIndex is reset to -1 before the new value is set.
        DG.SelectedIndex = -1
        DG.SelectedIndex = cbIndex
        For Each gi In DG.Items
            gi_cb = gi.Cells(0).FindControl(cbName)
            gi_cb.Checked = IIf(gi.ItemIndex = DG.SelectedIndex, True, False)
        Next
        If autoRead = True Then get_Selected()
    End Sub
    ''' <summary>
    ''' While editing, this locks the row check boxes, header sort links and pager links, so the
    ''' selection cannot move away from the record being edited.
    ''' </summary>
    Sub set_Selectable(ByRef thisGrid As DataGrid, ByVal thisStatus As Boolean)
        For i As Integer = 0 To thisGrid.Items.Count - 1
            CType(thisGrid.Items(i).FindControl("CheckBox1"), CheckBox).Enabled = thisStatus
        Next
        set_Headable(thisGrid, thisStatus)
        set_Pageable(thisGrid, thisStatus)
    End Sub
    Sub set_Headable(ByRef thisGrid As DataGrid, ByVal thisStatus As Boolean)
        ' Walks the cells of row 1 in the grid's inner table and enables or disables the first
        ' control of each cell. Cells without a control throw, and the empty Catch skips them.
        For i As Integer = 0 To thisGrid.Controls(0).Controls(1).Controls.Count - 1
            Try
                Dim ctlSingle As Control = thisGrid.Controls(0).Controls(1).Controls(i).Controls(0)
                Select Case ctlSingle.GetType().Name
                    Case "Label"
                        CType(ctlSingle, Label).Enabled = thisStatus
                    Case "LinkButton", "DataGridLinkButton"
                        CType(ctlSingle, LinkButton).Enabled = thisStatus
                End Select
            Catch
            End Try
        Next
    End Sub
    Sub set_Pageable(ByRef thisGrid As DataGrid, ByVal thisStatus As Boolean)
        ' Treats the last row of the grid's inner table as the pager and toggles the labels and
        ' links inside its first cell.
        Dim pagerIndex As Integer = thisGrid.Controls(0).Controls.Count - 1
        For i As Integer = 0 To thisGrid.Controls(0).Controls(pagerIndex).Controls(0).Controls.Count - 1
            Try
                Dim ctlSingle As Control = thisGrid.Controls(0).Controls(pagerIndex).Controls(0).Controls(i)
                Select Case ctlSingle.GetType().Name
                    Case "Label"
                        CType(ctlSingle, Label).Enabled = thisStatus
                    Case "LinkButton", "DataGridLinkButton"
                        CType(ctlSingle, LinkButton).Enabled = thisStatus
                End Select
            Catch
            End Try
        Next
    End Sub
#End Region
#Region "DataGrid 取值開始"
    ''' <summary>
    ''' Copies the selected row into the editor lists. The user comes from the label's text; the
    ''' sort and roster codes come from the labels' ToolTip.
    ''' </summary>
    Sub get_Selected()
        Try
            Dim gi As DataGridItem = grid_Main.Items(grid_Main.SelectedIndex)
            ' FindByValue returns Nothing when the row's value is not in the list. Reading .Value
            ' then throws, and so does a SelectedIndex of -1; both cases land in the Catch.
            ddl_cskUser.SelectedValue = ddl_cskUser.Items.FindByValue(DirectCast(gi.FindControl("lab_cskUser"), Label).Text).Value
            ddl_Sort.SelectedValue = ddl_Sort.Items.FindByValue(DirectCast(gi.FindControl("lab_csCode"), Label).ToolTip).Value
            ddl_Roster.SelectedValue = ddl_Roster.Items.FindByValue(DirectCast(gi.FindControl("lab_crCode"), Label).ToolTip).Value
        Catch
            ' On failure, the page returns to the idle state and a short notice is written
            ' straight into the response.
            set_Butten(grid_Main, "DEF")
            Response.Write("<b><font color=red>Sorry, couldn't find</font></b>")
        End Try
    End Sub
    ''' <summary>
    ''' Fills txt_csuUnit with the department names linked to a user. Names are joined by line
    ''' breaks with no break after the last one, so rows A, B and C give "A", newline, "B", newline,
    ''' "C".
    ''' </summary>
    Sub get_Unit(Optional ByVal parCskUser As String = Nothing)
        Dim dtDept As DataTable = GetDeptData() '基本資料檔部門檔
        Dim strCsmKind As String = ""
        ' With no page-level kind, the kind is read from the selected row's lab_cskKind ToolTip.
        ' This needs a valid SelectedIndex.
        If Me.strCsmKind = "" Then
            strCsmKind = DirectCast(grid_Main.Items(grid_Main.SelectedIndex).FindControl("lab_cskKind"), Label).ToolTip
        Else
            strCsmKind = Me.strCsmKind
        End If
        Dim dtUnit As DataTable = DB.Cash.DAT.CtrlSet.GetSelectUnitData(strCsmKind, parCskUser)
        txt_csuUnit.Text = ""
        ' An empty or failed result leaves the text box blank, because it is cleared before the
        ' loop.
        Try
            If dtUnit.Rows.Count > 0 Then
                For iK As Integer = 0 To dtUnit.Rows.Count - 1
                    txt_csuUnit.Text += IIf(iK <> dtUnit.Rows.Count - 1, dtUnit.Rows(iK).Item("dptName") & "" & vbCrLf, dtUnit.Rows(iK).Item("dptName") & "").ToString
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as get_Unit, but lists the cupPassUser values into txt_cupCskUser one per line.
    ''' </summary>
    Sub get_PassUser(Optional ByVal parCskUser As String = Nothing)
        Dim strCsmKind As String = ""
        If Me.strCsmKind = "" Then
            strCsmKind = DirectCast(grid_Main.Items(grid_Main.SelectedIndex).FindControl("lab_cskKind"), Label).ToolTip
        Else
            strCsmKind = Me.strCsmKind
        End If
        Dim dtUserPass As DataTable = DB.Cash.DAT.CtrlSet.GetSelectUserPassData(strCsmKind, parCskUser)
        txt_cupCskUser.Text = ""
        Try
            If dtUserPass.Rows.Count > 0 Then
                For iK As Integer = 0 To dtUserPass.Rows.Count - 1
                    txt_cupCskUser.Text += IIf(iK <> dtUserPass.Rows.Count - 1, dtUserPass.Rows(iK).Item("cupPassUser") & "" & vbCrLf, dtUserPass.Rows(iK).Item("cupPassUser") & "").ToString
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "日常作業 開始"
    ''' <summary>
    ''' Starts insert mode: the editors are cleared, the user list opens, and the grid is locked so
    ''' the selection cannot change mid-entry.
    ''' </summary>
    Private Sub btn_new_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_new.Click
        Call Initialize()
        Me.AddingNew = True '需置於 set_Butten 前方！
        set_Butten(grid_Main, "NEW")
        set_Editable(True)
        set_Selectable(grid_Main, False)
    End Sub
    ''' <summary>
    ''' Starts edit mode on the selected row. AddingNew = False keeps the user list locked in
    ''' set_Editable.
    ''' </summary>
    Private Sub btn_edit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_edit.Click
        Me.AddingNew = False '需置於 set_Butten 前方！
        set_Butten(grid_Main, "S2E")
        set_Editable(True)
        set_Selectable(grid_Main, False)
    End Sub
    ''' <summary>
    ''' Leaves insert mode by clearing the editors, or leaves edit mode by reloading the selected
    ''' row's saved values. Either way, the editors lock and the grid unlocks.
    ''' </summary>
    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        If Me.AddingNew = True Then
            Call Initialize()
            set_Butten(grid_Main, "N2C")
        Else
            set_Butten(grid_Main, "E2C")
            set_CheckBox(grid_Main, "CheckBox1", grid_Main.SelectedIndex, True)
        End If
        set_Editable(False)
        set_Selectable(grid_Main, True)
        Me.AddingNew = False '需置於最後！
    End Sub
    Private Sub grid_Main_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid_Main.SortCommand
        ' Sorting is ignored while a record is being edited.
        If btn_update.Enabled Then Return
        ' Clicking a new column sorts it ascending, and clicking it again adds " DESC". A third
        ' click compares "x DESC" with "x", finds them different, and goes back to ascending.
        If Me.ViewState("SortField") & "" = Nothing _
        OrElse Me.ViewState("SortField") <> e.SortExpression Then
            Me.ViewState("SortField") = e.SortExpression
        Else
            Me.ViewState("SortField") = e.SortExpression & " DESC"
        End If
        BindGrid()
        ' After re-sorting, the first row is selected and loaded into the editors.
        set_CheckBox(grid_Main, "CheckBox1", 0, True)
    End Sub
    Protected Sub txt_cupCskUser_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_cupCskUser.TextChanged
        ' Entering any proxy user turns on rb_UnitPassFlag.
        If Trim(txt_cupCskUser.Text) <> "" Then
            rb_UnitPassFlag.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Saves through the insert or update path, depending on AddingNew. Both helpers return "Y" on
    ''' success; any other value is shown as the error message.
    ''' </summary>
    Protected Sub btn_update_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_update.Click
        Dim bolReturnStatus As Boolean = False
        Dim strReturnValue As String = ""
        Try
            If AddingNew Then
                strReturnValue = UpdateAddCashKindUserData()
                If strReturnValue <> "Y" Then
                    WebMsgFun.Show(strReturnValue)
                    bolReturnStatus = False
                Else
                    WebMsgFun.Show("已新增!")
                    bolReturnStatus = True
                End If
            Else
                strReturnValue = UpdateEditCashKindUserData()
                If strReturnValue <> "Y" Then
                    WebMsgFun.Show(strReturnValue)
                    bolReturnStatus = False
                Else
                    WebMsgFun.Show("已更新!")
                    bolReturnStatus = True
                End If
            End If
        Catch ex As Exception
            WebMsgFun.Show(ex.Message.ToString)
            bolReturnStatus = False
        End Try
        ' On failure, the page stays in edit mode so the user can correct the values and try
        ' again.
        If bolReturnStatus = True Then
            '把單元過濾清除了，故要另設定給予原本值
            If AddingNew Then
                Call Initialize()
                BindGrid()
            End If
            If AddingNew Then
                set_Butten(grid_Main, "N2S")
                set_CheckBox(grid_Main, "CheckBox1", 0, True)
            Else
                ' After an edit, the grid is rebound so the changed values show, and E2S keeps the
                ' same row index selected.
                BindGrid() '使gridMain 顯示異動資料
                set_Butten(grid_Main, "E2S")
            End If
            ' AddingNew is still True up to this point; both blocks above depend on that.
            AddingNew = False   '出去後請使用所新增/編輯後的資料
            set_Editable(False)
            set_Selectable(grid_Main, True)
        End If
    End Sub
    ''' <summary>
    ''' Inserts one row for kind, user, sort code and roster code in its own transaction, and
    ''' returns "Y" once committed.
    ''' </summary>
    Private Function UpdateAddCashKindUserData() As String
        Dim dbTrans As SqlTransaction
        Dim dbCn As New SqlConnection(ToolsFun.MsDbFun.GetSqlConnStr()) '儲存資料
#Region "Insert DB"
        Try
            dbCn.Open()
            dbTrans = dbCn.BeginTransaction

            '新增主檔
            If DB.Cash.DAT.CtrlSet.InsertCashKindUserData(strCsmKind, ddl_cskUser.SelectedValue, ddl_Sort.SelectedValue, ddl_Roster.SelectedValue, , dbCn, dbTrans) <> "Y" Then
                WebMsgFun.Show("[cashKindUser]儲存失敗!")
                Exit Try
            End If
            dbTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' When the transaction has started, it is rolled back and the error is returned as
            ' text. When it has not started, for example because the connection failed to open, a
            ' connection message is shown and the exception is rethrown to the caller's Catch.
            If Not dbTrans Is Nothing Then
                dbTrans.Rollback()
                Return "新增失敗!" & ex.Message.ToString
            End If
            WebMsgFun.Show("SQL Server 不存在或拒絕存取。")
            Throw ex
        Finally
            dbCn.Close()
        End Try
#End Region
    End Function

    ''' <summary>
    ''' Same flow as UpdateAddCashKindUserData, but updates the row identified by kind and the
    ''' locked user.
    ''' </summary>
    Private Function UpdateEditCashKindUserData() As String
        Dim dbTrans As SqlTransaction
        Dim dbCn As New SqlConnection(ToolsFun.MsDbFun.GetSqlConnStr()) '儲存資料
#Region "Update DB"
        Try
            dbCn.Open()
            dbTrans = dbCn.BeginTransaction

            '更新主檔
            If DB.Cash.DAT.CtrlSet.UpdateCashKindUserData(strCsmKind, ddl_cskUser.SelectedValue, ddl_Sort.SelectedValue, ddl_Roster.SelectedValue, , , , dbCn, dbTrans) <> "Y" Then
                WebMsgFun.Show("[cashKindUser]儲存失敗!")
                Exit Try
            End If
            dbTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If Not dbTrans Is Nothing Then
                dbTrans.Rollback()
                Return "儲存失敗!" & ex.Message.ToString
            End If
            WebMsgFun.Show("SQL Server 不存在或拒絕存取。")
            Throw ex
        Finally
            dbCn.Close()
        End Try
#End Region
    End Function

    ''' <summary>
    ''' Inserts the user row with the pass flag, then its departments, then its proxy users, all in
    ''' one transaction, so a failure in any step leaves none of them committed.
    ''' </summary>
    Private Function UpdateAddKindUserData() As String
        Dim dbTrans As SqlTransaction

        Dim dbCn As New SqlConnection(ToolsFun.MsDbFun.GetSqlConnStr()) '儲存資料
#Region "Insert DB"
        Try
            dbCn.Open()
            dbTrans = dbCn.BeginTransaction

            '新增主檔
            If DB.Cash.DAT.CtrlSet.InsertKindUserData(strCsmKind, ddl_cskUser.SelectedValue, IIf(rb_UnitPassFlag.Checked = True, "1", "0"), , dbCn, dbTrans) <> "Y" Then
                WebMsgFun.Show("[cashKindUser]儲存失敗!")
                Exit Try
            End If
            '檢查是否有輸入單位()
            Dim dtDept As DataTable = GetDeptData()
            Dim arrayUnit() As String
            Dim strUnit As String = ""
            ' Line breaks are turned into "|" before splitting, so "A", newline, "B" becomes
            ' {"A","B"}. An empty box leaves the array Nothing, and that step is skipped.
            strUnit = Replace(txt_csuUnit.Text, vbCrLf, "|")
            If strUnit <> "" Then arrayUnit = Split(strUnit, "|")
            If Not IsNothing(arrayUnit) Then
                Dim strDeptCode As String = ""
                For iK As Integer = 0 To arrayUnit.Length - 1
                    ' Each line must exactly match a department name in the list for the current
                    ' year and month. Single quotes are doubled for the filter expression. A line
                    ' that matches nothing, including a blank line, leaves dataArr empty; the
                    ' index throws, and the Catch rolls back.
                    Dim dataArr() As DataRow = dtDept.Select("dptName='" & Replace(arrayUnit(iK), "'", "''") & "'")
                    If dataArr(0).Item("dptCode") & "" <> "" Then
                        strDeptCode = dataArr(0).Item("dptCode") & ""
                        '新增副檔(部門代號) 
                        If DB.Cash.DAT.CtrlSet.InsertUnitData(strCsmKind, strDeptCode, ddl_cskUser.SelectedValue, , dbCn, dbTrans) <> "Y" Then
                            WebMsgFun.Show("[cashKindUnit]儲存失敗!")
                            Exit Try
                        End If
                    End If
                Next
            End If
            '檢查是否有輸入授權代理人
            Dim arrayUserPass() As String
            Dim strUserPass As String = ""
            ' Proxy users are taken one per line, the same way as departments, and each line is
            ' inserted as given.
            strUserPass = Replace(txt_cupCskUser.Text, vbCrLf, "|")
            If strUserPass <> "" Then arrayUserPass = Split(strUserPass, "|")
            If Not IsNothing(arrayUserPass) Then
                For iK As Integer = 0 To arrayUserPass.Length - 1
                    '新增副檔(授權代理人)  
                    If DB.Cash.DAT.CtrlSet.InsertUserPassData(strCsmKind, ddl_cskUser.SelectedValue, arrayUserPass(iK), , dbCn, dbTrans) <> "Y" Then
                        WebMsgFun.Show("[cashKindUserPass]儲存失敗!")
                        Exit Try
                    End If
                Next
            End If
            dbTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If Not dbTrans Is Nothing Then
                dbTrans.Rollback()
                Return "新增失敗!" & ex.Message.ToString
            End If
            WebMsgFun.Show("SQL Server 不存在或拒絕存取。")
            Throw ex
        Finally
            dbCn.Close()
        End Try
#End Region
    End Function
    ''' <summary>
    ''' Replaces the user's pass flag, departments and proxy users. In edit mode, old department and
    ''' proxy rows are deleted before the lines in the text boxes are inserted again, all inside one
    ''' transaction.
    ''' </summary>
    Private Function UpdateEditKindUserData() As String
        Dim dbTrans As SqlTransaction
        Dim dbCn As New SqlConnection(ToolsFun.MsDbFun.GetSqlConnStr()) '儲存資料
#Region "Update DB"
        Try
            dbCn.Open()
            dbTrans = dbCn.BeginTransaction

            '更新主檔
            If DB.Cash.DAT.CtrlSet.UpdateKindUserData(strCsmKind, ddl_cskUser.SelectedValue, , , IIf(rb_UnitPassFlag.Checked = True, "1", "0"), , , dbCn, dbTrans) <> "Y" Then
                WebMsgFun.Show("[cashKindUser]儲存失敗!")
                Exit Try
            End If
            ' The delete runs only when editing, so in insert mode the insert lines below add to
            ' whatever rows already exist.
            If AddingNew = False Then
                '修改時,刪除副檔(部門代號)
                If DB.Cash.DAT.CtrlSet.DeleteUnitData(strCsmKind, ddl_cskUser.SelectedValue, , , dbCn, dbTrans) <> "Y" Then
                    WebMsgFun.Show("[cashKindUnit]更新前刪除失敗!")
                    Exit Try
                End If
            End If
            '檢查是否有輸入單位()
            Dim dtDept As DataTable = GetDeptData()
            Dim arrayUnit() As String
            Dim strUnit As String = ""
            strUnit = Replace(txt_csuUnit.Text, vbCrLf, "|")
            If strUnit <> "" Then arrayUnit = Split(strUnit, "|")
            If Not IsNothing(arrayUnit) Then
                Dim strDeptCode As String = ""
                For iK As Integer = 0 To arrayUnit.Length - 1
                    Dim dataArr() As DataRow = dtDept.Select("dptName='" & Replace(arrayUnit(iK), "'", "''") & "'")
                    If dataArr(0).Item("dptCode") & "" <> "" Then
                        strDeptCode = dataArr(0).Item("dptCode") & ""
                        '新增副檔(部門代號) 
                        If DB.Cash.DAT.CtrlSet.InsertUnitData(strCsmKind, strDeptCode, ddl_cskUser.SelectedValue, , dbCn, dbTrans) <> "Y" Then
                            WebMsgFun.Show("[cashKindUnit]儲存失敗!")
                            Exit Try
                        End If
                    End If
                Next
            End If
            If AddingNew = False Then
                '修改時,刪除副檔(授權代理人)
                If DB.Cash.DAT.CtrlSet.DeleteUserPassData(strCsmKind, ddl_cskUser.SelectedValue, , , dbCn, dbTrans) <> "Y" Then
                    WebMsgFun.Show("[cashKindUserPass]更新前刪除失敗!")
                    Exit Try
                End If
            End If
            '檢查是否有輸入授權代理人
            Dim arrayUserPass() As String
            Dim strUserPass As String = ""
            strUserPass = Replace(txt_cupCskUser.Text, vbCrLf, "|")
            If strUserPass <> "" Then arrayUserPass = Split(strUserPass, "|")
            If Not IsNothing(arrayUserPass) Then
                For iK As Integer = 0 To arrayUserPass.Length - 1
                    '新增副檔(授權代理人)  
                    If DB.Cash.DAT.CtrlSet.InsertUserPassData(strCsmKind, ddl_cskUser.SelectedValue, arrayUserPass(iK), , dbCn, dbTrans) <> "Y" Then
                        WebMsgFun.Show("[cashKindUserPass]儲存失敗!")
                        Exit Try
                    End If
                Next
            End If
            dbTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If Not dbTrans Is Nothing Then
                dbTrans.Rollback()
                Return "更新失敗!" & ex.Message.ToString
            End If
            WebMsgFun.Show("SQL Server 不存在或拒絕存取。")
            Throw ex
        Finally
            dbCn.Close()
        End Try
#End Region
    End Function
    ''' <summary>
    ''' Gets the department list valid up to the cut-off date worked out from the session year and
    ''' month.
    ''' </summary>
    Private Function GetDeptData() As DataTable
        Dim strStopDate As String = GetBasicDataStopDate(intDefYear, intDefMonth)
        Dim dtDept As DataTable = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate) '基本資料檔部門檔

        Return dtDept
    End Function

    ''' <summary>
    ''' 傳回該年月最後一日為廢止日期
    ''' </summary>
    ''' <param name="parWorkYear">年</param>
    ''' <param name="parWorkMonth">月</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBasicDataStopDate(ByVal parWorkYear As Integer, ByVal parWorkMonth As Integer) As String
        Dim strStopDate As String
        ' When the session year matches this year, the cut-off is the last day of the session
        ' month: year plus 1911, month, then DaysInMonth, so month 2 of a leap year ends on day
        ' 29. Any other year cuts off at 12/31 of that year. DaysInMonth throws when the month is
        ' outside 1 to 12.
        If parWorkYear = System.DateTime.Today.Year - 1911 Then
            strStopDate = parWorkYear + 1911 & "/" & parWorkMonth & "/" & System.DateTime.DaysInMonth(parWorkYear + 1911, parWorkMonth)
        Else
            strStopDate = parWorkYear + 1911 & "/12/31"
        End If
        Return strStopDate
    End Function
    ''' <summary>
    ''' Deletes the record identified by kind, user and sort code from the editor lists, which hold
    ''' the selected row after get_Selected. On success, the grid is rebound and the page returns to
    ''' idle.
    ''' </summary>
    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_delete.Click
        Dim dbTrans As SqlTransaction
        Dim dbCn As New SqlConnection(ToolsFun.MsDbFun.GetSqlConnStr()) '刪除資料
#Region "Delete DB"
        Try
            dbCn.Open()
            dbTrans = dbCn.BeginTransaction
            '刪除主檔
            If DB.Cash.DAT.CtrlSet.DeleteCashKindUserData(strCsmKind, ddl_cskUser.SelectedValue, ddl_Sort.SelectedValue, , dbCn, dbTrans) <> "Y" Then
                WebMsgFun.Show("[cashKindUser]刪除失敗!")
                ' Exit Sub still runs Finally, so the connection closes without a commit.
                Exit Sub
            End If
            dbTrans.Commit()
            WebMsgFun.Show("已刪除")
            Call Initialize()
            BindGrid()
            set_Butten(grid_Main, "S2D")
        Catch ex As Exception
            ' The rollback or connection message is shown, and the exception is then rethrown past
            ' the page.
            If Not dbTrans Is Nothing Then
                dbTrans.Rollback()
                WebMsgFun.Show("刪除失敗!" & ex.Message.ToString)
            Else
                WebMsgFun.Show("SQL Server 不存在或拒絕存取。")
            End If
            Throw ex
        Finally
            dbCn.Close()
        End Try
#End Region
    End Sub
#End Region

#Region "goto"
    ''' <summary>
    ''' Jumps to a manager by exact cskUser value. It ignores the request while editing and always
    ''' resets the box to its prompt text.
    ''' </summary>
    Protected Sub text_goto_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles text_goto.TextChanged
        If btn_update.Enabled Then
            text_goto.Text = "尋找管理人員"
            Exit Sub
        End If
        Dim strEmp As String = Trim(text_goto.Text)

        Dim dtData As DataTable
        dtData = LoadGridMainData(strCsmKind)
        ' The view is sorted by cskUser descending so Find can search that column. The same sort
        ' goes into ViewState, so later BindGrid calls keep the order the jump used.
        dtData.DefaultView.Sort = "cskUser DESC"
        Me.ViewState("SortField") = "cskUser DESC"
        ' Find returns the row position, or -1 when there is no match. Position 23 with PageSize
        ' 10 gives page 2, row 3. For -1, integer division gives 0 and Mod gives -1, so only index
        ' is needed to detect the miss.
        Dim iResult As Object = dtData.DefaultView.Find(strEmp)
        Dim pageNo As Integer = iResult \ grid_Main.PageSize
        Dim index As Integer = iResult Mod grid_Main.PageSize
        If index = -1 Then
            WebMsgFun.Show("未能找到該筆資料")
            text_goto.Text = "尋找管理人員"
            ' On a miss, the selection is cleared.
            set_CheckBox(grid_Main, "CheckBox1", index)
            Exit Sub
        End If
        '頁碼為索引位置除以grid 每頁筆數
        grid_Main.CurrentPageIndex = pageNo
        grid_Main.DataSource = dtData.DefaultView
        grid_Main.DataBind()
        li_gridCnt.Text = "共 " & dtData.DefaultView.Count & " 筆資料｜"
        text_goto.Text = "尋找管理人員"
        set_CheckBox(grid_Main, "CheckBox1", index, True)
    End Sub
#End Region

    ''' <summary>
    ''' The kind has already been reread from ddlKind in Page_Load, so this handler only restarts at
    ''' page 0, rebinds, and returns to the idle state.
    ''' </summary>
    Private Sub ddlKind_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlKind.SelectedIndexChanged
        grid_Main.CurrentPageIndex = 0
        BindGrid()
        set_Butten(grid_Main, "DEF")
    End Sub
End Class
