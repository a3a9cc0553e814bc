' Builds a list of payment detail rows from scanned voucher numbers, lets the user tick rows, and
' hands the ticked set to another page through Session. Each scan posts back to
' txt_acmWordNum_TextChanged, which copies the ticked grid rows into objGrid2DT and then calls
' LoadGrid2Data. LoadGrid2Data queries the rows for the scanned number and rebinds DataGrid2,
' putting the newest scan first. DataGrid2_ItemDataBound decides for each row whether its checkbox
' may be ticked, and SumDataGrid2Data totals the ticked rows. objGrid2DT is a field of the page
' instance, so it starts empty on every request, and between postbacks the selection lives only in
' the grid's rendered rows. btn_Input_Click collects the ticked rows once more and stores the
' table under a fresh GUID key.
Imports DB
Imports DB.Cash.DAT
Imports InformationSecurityDefense.Defense_XSS

Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class FrmScanBarCode
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Working table of selected rows, rebuilt on each request. Its columns are added in
    ''' InitComplete, so anything that fills it must run after Init.
    ''' </summary>
    Dim objGrid2DT As New DataTable
    ''' <summary>
    ''' These query-string values are read in Page_Load on every request, postbacks included.
    ''' Control events such as TextChanged and Click fire after Load, so the handlers always see
    ''' them set.
    ''' </summary>
    Dim strCrCode As String
    Dim strCsCode As String
    Dim strCsmKind As String

    Dim intDefYear As Integer
    Dim strPhase As String
    ''' <summary>
    ''' Set to the fixed value "acpBgtUnitNo" in Page_Load and passed to GetCashDtlDT as a filter
    ''' argument in the phase "1" branches.
    ''' </summary>
    Dim strUnitFilter As String
    ''' <summary>
    ''' A value of "1" makes phase "1" use GetCashDtlDT with the unit filter, whatever strCsmKind
    ''' is.
    ''' </summary>
    Dim strPoint As String


#Region "InitComplete 事件"
    ''' <summary>
    ''' Adds the columns before Load, so SaveGrid2Data and LoadGrid2Data can write into objGrid2DT.
    ''' Columns added without a type hold strings, and the key comparisons below convert them for
    ''' the numeric test.
    ''' </summary>
    Private Sub FrmScanBarCode_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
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
        objGrid2DT.Columns.Add("acvPassMoney")
        objGrid2DT.Columns.Add("acmWordNum")
        objGrid2DT.Columns.Add("plnPlanName")
        objGrid2DT.Columns.Add("oulOutlayName")
        objGrid2DT.Columns.Add("acmWorkUserNo")
        objGrid2DT.Columns.Add("acvMemo")
        objGrid2DT.Columns.Add("OrderFlag")
        objGrid2DT.Columns.Add("checkedFlag")
        objGrid2DT.Columns.Add("acpPayNo1")
        objGrid2DT.Columns.Add("acvSubNo1")
        objGrid2DT.Columns.Add("plnPlanCode")
        objGrid2DT.Columns.Add("UnitNo")
        ' Typed Int32 so the "tmpOrderNo DESC" sort is numeric. As strings, "9" would sort above
        ' "10"; as integers, 10 comes first.
        objGrid2DT.Columns.Add("tmpOrderNo", GetType(System.Int32))
    End Sub
#End Region

#Region "Page Load 事件"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        strCrCode = Request.QueryString.Item("crCode")
        strCsCode = Request.QueryString.Item("csCode")
        strCsmKind = Request.QueryString.Item("csmKind")
        ' CInt converts the query value to the default year that each scan passes to
        ' LoadGrid2Data.
        intDefYear = CInt(Request.QueryString.Item("intDefYear"))
        strPhase = Request.QueryString.Item("Phase")
        strPoint = Request.QueryString.Item("Point")
        strUnitFilter = "acpBgtUnitNo"

        ' Reset to "add" on every request, postbacks included.
        ViewState("strWorkStatus") = "add"
        If IsPostBack = False Then
            ' Binding an empty source renders the grid with no rows on the first visit.
            DataGrid2.DataSource = ""
            DataGrid2.DataBind()
            txt_acmWordNum.Focus()

            BindDDLSortListData()

            ' If csCode is not among the bound dropdown values, setting SelectedValue throws, and
            ' the catch leaves nothing selected.
            Try
                ddl_SortList.SelectedValue = strCsCode
            Catch ex As Exception
                ddl_SortList.SelectedIndex = -1
            End Try

        End If

    End Sub
#End Region

#Region "BindDDLSortListData"
    Sub BindDDLSortListData()
        ' Lists the sort options for the current csmKind. The selected value feeds the
        ' GetCashDtl1DT calls in LoadGrid2Data.
        ddl_SortList.DataSource = CtrlSet.GetCashCsDT(strCsmKind)
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()
    End Sub
#End Region

#Region "LoadGrid2Data"
    ''' <summary>
    ''' Fetches the rows for one scanned voucher number, binds them so ItemDataBound can set each
    ''' checkbox, and merges the ticked ones into objGrid2DT. When objGrid2DT then has rows, it
    ''' rebinds the grid from that table, newest scan first.
    ''' </summary>
    Private Sub LoadGrid2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parCrCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPhase As String = "0")
        Dim dt As DataTable
        Dim i As Integer
        Dim dr As DataRow

        ' The query depends on parPhase, and for phase "1" on strPoint and strCsmKind. Kinds "0"
        ' and "1" differ only in one flag argument, and both also pass the dropdown's selected
        ' value.
        Select Case parPhase
            Case "0"
                dt = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , , , , strCsmKind, 0, "0", parCrCode, parAcmWordNum, False)
            Case "1"
                If strPoint = "1" Then
                    dt = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , , strUnitFilter, , strCsmKind, 0, "1", parCrCode, parAcmWordNum, False)
                Else
                    If strCsmKind = "0" Then
                        dt = DB.Cash.DAT.ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, "0", Nothing, Nothing, Nothing, "4", Nothing, "1", "0", parCrCode, False, parAcmWordNum, True, "0", "0", ddl_SortList.SelectedValue, "1")
                    ElseIf strCsmKind = "1" Then
                        dt = DB.Cash.DAT.ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, "0", Nothing, Nothing, Nothing, "4", Nothing, "1", "0", parCrCode, False, parAcmWordNum, True, "0", "1", ddl_SortList.SelectedValue, "1")
                    ElseIf strCsmKind = "2" Then
                        dt = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , , strUnitFilter, , strCsmKind, 0, "1", parCrCode, parAcmWordNum, False)
                    End If
                End If
        End Select

        ' With no rows found, the message is shown but the method goes on. SaveGrid2Data then sees
        ' an empty grid, and any rows already saved in objGrid2DT are rebound, so an unknown scan
        ' keeps the earlier selection.
        If dt.Rows.Count = 0 Then
            ToolsFun.WebMsgFun.Show("找不到該筆資料!")
        Else
            dt.Columns.Add("tmpOrderNo")
            For Each dr In dt.Rows
                ' Items.Count is read before the new bind, so every new row gets the number of
                ' rows already in the grid. If the grid held 3 rows, each new row gets 3, which
                ' places the new batch first under the descending sort.
                dr("tmpOrderNo") = DataGrid2.Items.Count
            Next

        End If

        ' Binding fires DataGrid2_ItemDataBound for each new row, which sets whether it is ticked
        ' before SaveGrid2Data reads it.
        DataGrid2.DataSource = dt
        DataGrid2.DataBind()

        ' Adds the ticked new rows to objGrid2DT. Unticked new rows are left out, so once
        ' objGrid2DT is rebound below, only ticked rows stay visible.
        SaveGrid2Data()
        If objGrid2DT.Rows.Count > 0 Then
            ' A DataTable binds through its DefaultView, so this sort decides the displayed order.
            objGrid2DT.DefaultView.Sort = "tmpOrderNo DESC"
            DataGrid2.DataSource = objGrid2DT
            DataGrid2.DataBind()
        End If

        ' These rows are appended after the last DataBind, so they are in objGrid2DT for the rest
        ' of this request but not in the grid it renders.
        dt.DefaultView.RowFilter = " OrderFlag='1' "
        For i = 0 To dt.DefaultView.Count - 1
            dr = objGrid2DT.NewRow
            dr("acmYear") = dt.DefaultView(i).Item("acmYear")
            dr("acmNo") = dt.DefaultView(i).Item("acmNo")
            dr("acvNo") = dt.DefaultView(i).Item("acvNo")
            dr("acmNo1") = dt.DefaultView(i).Item("acmNo1")
            dr("acvNo1") = dt.DefaultView(i).Item("acvNo1")
            dr("acmNo2") = dt.DefaultView(i).Item("acmNo2")
            dr("acvNo2") = dt.DefaultView(i).Item("acvNo2")
            dr("acpPayYear") = dt.DefaultView(i).Item("acpPayYear")
            dr("acpPayNo") = dt.DefaultView(i).Item("acpPayNo")
            dr("acvSubNo") = dt.DefaultView(i).Item("acvSubNo")
            dr("acvPassMoney") = dt.DefaultView(i).Item("acvPassMoney")
            dr("acmWordNum") = dt.DefaultView(i).Item("acmWordNum")
            dr("plnPlanName") = dt.DefaultView(i).Item("plnPlanName")
            dr("oulOutlayName") = dt.DefaultView(i).Item("oulOutlayName")
            dr("acmWorkUserNo") = dt.DefaultView(i).Item("acmWorkUserNo")
            dr("acvMemo") = dt.DefaultView(i).Item("acvMemo")
            dr("OrderFlag") = dt.DefaultView(i).Item("OrderFlag")
            dr("checkedFlag") = dt.DefaultView(i).Item("checkedFlag")
            dr("acpPayNo1") = dt.DefaultView(i).Item("acpPayNo1")
            dr("acvSubNo1") = dt.DefaultView(i).Item("acvSubNo1")
            objGrid2DT.Rows.Add(dr)
        Next
    End Sub
#End Region

#Region "更新grid2中的項目"
    Private Sub BindGrid2Data()
        Dim i As Integer
        Dim j As Integer

        If objGrid2DT.Rows.Count > 0 Then
            For i = 0 To objGrid2DT.Rows.Count - 1
                With DataGrid2
                    For j = 0 To .Items.Count - 1
                        If (objGrid2DT.Rows(i).Item("acmYear") = Val(CType(.Items(j).FindControl("labacmYear"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acmNo") = Val(CType(.Items(j).FindControl("labacmNo"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acvNo") = Val(CType(.Items(j).FindControl("labacvNo"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acmNo1") = Val(CType(.Items(j).FindControl("labacmNo1"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acvNo1") = Val(CType(.Items(j).FindControl("labacvNo1"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acmNo2") = Val(CType(.Items(j).FindControl("labacmNo2"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acvNo2") = Val(CType(.Items(j).FindControl("labacvNo2"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acpPayYear") = Val(CType(.Items(j).FindControl("labacpPayYear"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acpPayNo") = Val(CType(.Items(j).FindControl("labacpPayNo"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acvSubNo") = Val(CType(.Items(j).FindControl("labacvSubNo"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acpPayNo1") = Val(CType(.Items(j).FindControl("labacpPayNo1"), Label).Text)) And _
                        (objGrid2DT.Rows(i).Item("acvSubNo1") = Val(CType(.Items(j).FindControl("labacvSubNo1"), Label).Text)) Then
                            Exit For
                        End If
                    Next
                End With
            Next
        End If


    End Sub
#End Region

#Region "節錄grig中已挑選的資料"
    ''' <summary>
    ''' Copies each ticked grid row into objGrid2DT unless a row with the same twelve key values is
    ''' already there. Calling it twice in one request therefore does not duplicate rows.
    ''' </summary>
    Private Sub SaveGrid2Data()
        Dim dr As DataRow
        Dim i As Integer
        Dim cb As System.Web.UI.HtmlControls.HtmlInputCheckBox
        Dim blnSearchFlag As Boolean = True

        With DataGrid2
            For i = 0 To .Items.Count - 1
                cb = CType(.Items(i).FindControl("CBdgSelect"), System.Web.UI.HtmlControls.HtmlInputCheckBox)
                ' A match on every key field sets blnSearchFlag to False and stops the search. Any
                ' non-matching row sets it back to True, so only a match found before the loop
                ' ends blocks the add.
                For j = 0 To objGrid2DT.Rows.Count - 1
                    If (objGrid2DT.Rows(j).Item("acmYear") = Val(CType(DataGrid2.Items(i).FindControl("labacmYear"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acmNo") = Val(CType(DataGrid2.Items(i).FindControl("labacmNo"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acvNo") = Val(CType(DataGrid2.Items(i).FindControl("labacvNo"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acmNo1") = Val(CType(DataGrid2.Items(i).FindControl("labacmNo1"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acvNo1") = Val(CType(DataGrid2.Items(i).FindControl("labacvNo1"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acmNo2") = Val(CType(DataGrid2.Items(i).FindControl("labacmNo2"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acvNo2") = Val(CType(DataGrid2.Items(i).FindControl("labacvNo2"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acpPayYear") = Val(CType(DataGrid2.Items(i).FindControl("labacpPayYear"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acpPayNo") = Val(CType(DataGrid2.Items(i).FindControl("labacpPayNo"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acvSubNo") = Val(CType(DataGrid2.Items(i).FindControl("labacvSubNo"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acpPayNo1") = Val(CType(DataGrid2.Items(i).FindControl("labacpPayNo1"), Label).Text)) And _
                    (objGrid2DT.Rows(j).Item("acvSubNo1") = Val(CType(DataGrid2.Items(i).FindControl("labacvSubNo1"), Label).Text)) Then
                        If cb IsNot Nothing Then
                            blnSearchFlag = False
                            Exit For
                        End If
                    Else
                        blnSearchFlag = True
                    End If
                Next

                ' When objGrid2DT is empty the inner loop does not run, and the flag keeps its
                ' earlier value, which starts as True.
                If blnSearchFlag = True Then
                    If cb.Checked = True Then
                        dr = objGrid2DT.NewRow
                        dr("acmYear") = Val(CType(.Items(i).FindControl("labacmYear"), Label).Text)
                        dr("acmNo") = Val(CType(.Items(i).FindControl("labacmNo"), Label).Text)
                        dr("acvNo") = Val(CType(.Items(i).FindControl("labacvNo"), Label).Text)
                        dr("acmNo1") = Val(CType(.Items(i).FindControl("labacmNo1"), Label).Text)
                        dr("acvNo1") = Val(CType(.Items(i).FindControl("labacvNo1"), Label).Text)
                        dr("acmNo2") = Val(CType(.Items(i).FindControl("labacmNo2"), Label).Text)
                        dr("acvNo2") = Val(CType(.Items(i).FindControl("labacvNo2"), Label).Text)
                        dr("acpPayYear") = Val(CType(.Items(i).FindControl("labacpPayYear"), Label).Text)
                        dr("acpPayNo") = Val(CType(.Items(i).FindControl("labacpPayNo"), Label).Text)
                        dr("acvSubNo") = Val(CType(.Items(i).FindControl("labacvSubNo"), Label).Text)
                        ' Thousands separators are removed before Val, so "1,250" is stored as
                        ' 1250.
                        dr("acvPassMoney") = Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))
                        dr("acmWordNum") = CType(.Items(i).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip
                        dr("plnPlanName") = CType(.Items(i).FindControl("lab_plnPlanName"), Label).Text
                        dr("oulOutlayName") = CType(.Items(i).FindControl("lab_oulOutlayName"), Label).Text
                        ' Worker number and memo come from cell positions 5 and 6, so reordering
                        ' the grid's columns changes what is copied.
                        dr("acmWorkUserNo") = .Items(i).Cells(5).Text
                        dr("acvMemo") = .Items(i).Cells(6).Text
                        dr("OrderFlag") = CType(.Items(i).FindControl("labOrderFlag"), Label).Text
                        dr("checkedFlag") = cb.Checked
                        dr("acpPayNo1") = Val(CType(.Items(i).FindControl("labacpPayNo1"), Label).Text)
                        dr("acvSubNo1") = Val(CType(.Items(i).FindControl("labacvSubNo1"), Label).Text)
                        dr("plnPlanCode") = CType(.Items(i).FindControl("LBdgPlnPlanCode"), Label).Text
                        dr("UnitNo") = CType(.Items(i).FindControl("LBdgUnitNo"), Label).Text
                        ' Carrying the label's order number keeps a row in its original scan batch
                        ' when the table is re-sorted and rebound.
                        dr("tmpOrderNo") = CType(.Items(i).FindControl("LBtmpOrderNo"), Label).Text
                        objGrid2DT.Rows.Add(dr)
                    End If
                End If
            Next
        End With


    End Sub
#End Region

#Region "節錄grig中已挑選的資料"
    ''' <summary>
    ''' Adds every ticked row without checking for duplicates. It is the first step of
    ''' btn_Input_Click, where objGrid2DT is still empty for the request. Unlike SaveGrid2Data, it
    ''' leaves plan code, unit and order number unset.
    ''' </summary>
    Private Sub SaveGrid2DataChecked()
        Dim dr As DataRow
        Dim i As Integer
        Dim cb As System.Web.UI.HtmlControls.HtmlInputCheckBox

        With DataGrid2
            For i = 0 To .Items.Count - 1
                cb = CType(.Items(i).FindControl("CBdgSelect"), System.Web.UI.HtmlControls.HtmlInputCheckBox)
                If cb IsNot Nothing Then
                    If cb.Checked = True Then
                        dr = objGrid2DT.NewRow
                        dr("acmYear") = Val(CType(.Items(i).FindControl("labacmYear"), Label).Text)
                        dr("acmNo") = Val(CType(.Items(i).FindControl("labacmNo"), Label).Text)
                        dr("acvNo") = Val(CType(.Items(i).FindControl("labacvNo"), Label).Text)
                        dr("acmNo1") = Val(CType(.Items(i).FindControl("labacmNo1"), Label).Text)
                        dr("acvNo1") = Val(CType(.Items(i).FindControl("labacvNo1"), Label).Text)
                        dr("acmNo2") = Val(CType(.Items(i).FindControl("labacmNo2"), Label).Text)
                        dr("acvNo2") = Val(CType(.Items(i).FindControl("labacvNo2"), Label).Text)
                        dr("acpPayYear") = Val(CType(.Items(i).FindControl("labacpPayYear"), Label).Text)
                        dr("acpPayNo") = Val(CType(.Items(i).FindControl("labacpPayNo"), Label).Text)
                        dr("acvSubNo") = Val(CType(.Items(i).FindControl("labacvSubNo"), Label).Text)
                        dr("acvPassMoney") = Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))
                        dr("acmWordNum") = CType(.Items(i).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip
                        dr("plnPlanName") = CType(.Items(i).FindControl("lab_plnPlanName"), Label).Text
                        dr("oulOutlayName") = CType(.Items(i).FindControl("lab_oulOutlayName"), Label).Text
                        dr("acmWorkUserNo") = .Items(i).Cells(5).Text
                        dr("acvMemo") = .Items(i).Cells(6).Text
                        dr("OrderFlag") = CType(.Items(i).FindControl("labOrderFlag"), Label).Text
                        dr("checkedFlag") = cb.Checked
                        dr("acpPayNo1") = Val(CType(.Items(i).FindControl("labacpPayNo1"), Label).Text)
                        dr("acvSubNo1") = Val(CType(.Items(i).FindControl("labacvSubNo1"), Label).Text)
                        objGrid2DT.Rows.Add(dr)
                    End If
                End If
            Next
        End With


    End Sub
#End Region

#Region "SumDataGrid2Data"
    ''' <summary>
    ''' Counts the ticked rows and adds up their amounts, skipping separators. Ticked rows showing
    ''' "1,200" and "300" give a count of 2 and a total of 1500. Rows locked in ItemDataBound are
    ''' unticked, so they are not counted.
    ''' </summary>
    Private Sub SumDataGrid2Data()
        Dim i As Integer
        Dim intCsmScheCnt As Integer
        Dim dblCsmScheMoney As Double

        With DataGrid2
            For i = 0 To .Items.Count - 1
                Dim CBdgSelect As HtmlControls.HtmlInputCheckBox = .Items(i).FindControl("CBdgSelect")
                Dim LBdgMoney As Label = CType(.Items(i).FindControl("LBdgMoney"), Label)

                If CBdgSelect.Checked Then
                    intCsmScheCnt = intCsmScheCnt + 1
                    dblCsmScheMoney = dblCsmScheMoney + Val(Replace(LBdgMoney.Text, ",", ""))
                End If
            Next

        End With

        ' Both totals are assigned through implicit conversion to text.
        TBCsmCnt.Text = intCsmScheCnt
        TBCsmMoney.Text = dblCsmScheMoney
    End Sub
#End Region

#Region "DataGrid2_ItemDataBound"
    ''' <summary>
    ''' Decides for each bound row whether it may be ticked. It runs on every bind, both for the
    ''' fresh query result and for the rebind from objGrid2DT.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        '在 dataGrid 中的每一個 row 被 Bind 時, 檢查 dataitem 是否存在
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then

            'Item Template 項目中的控制項
            Dim cb As HtmlControls.HtmlInputCheckBox = CType(e.Item.FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
            ' Empty bound cells render as "&nbsp;", so it is stripped before the emptiness checks.
            Dim strTmpPlnPlanName As String = Replace(CType(e.Item.FindControl("lab_plnPlanName"), Label).Text, "&nbsp;", "")
            Dim strTmpOulOutlayName As String = Replace(CType(e.Item.FindControl("lab_oulOutlayName"), Label).Text, "&nbsp;", "")
            Dim strtmpWordNum As String = CType(e.Item.FindControl("lbtn_acmWordNum"), LinkButton).ToolTip


            ' Rows with both names present keep the checkbox state they were bound with. A row
            ' with no plan name is enabled and ticked. A row with a plan name but no outlay name
            ' is checked against the non-outlay code table.
            If strTmpPlnPlanName = "" Or strTmpOulOutlayName = "" Then
                If strTmpPlnPlanName <> "" Then
                    '*****判斷是否為必須於費用代理科目輸入計畫或用途別，而未輸入所發出之非絕對執行數項目 若是則不可點選 start*****
                    Dim dtNonOutlayCode As DataTable
                    Dim intYear As Integer = CInt(CType(e.Item.FindControl("LBdgAcmYear"), Label).Text)
                    Dim strPlanCode As String = CType(e.Item.FindControl("LBdgPlnPlanCode"), Label).Text
                    Dim strUnitNo As String = CType(e.Item.FindControl("LBdgUnitNo"), Label).Text
                    ' No matching non-outlay code for the row's year, plan code and unit means the
                    ' row must be locked.
                    dtNonOutlayCode = DB.Cash.DAT.ActAccCode.GetNonOutlayCodeDT(intYear, strPlanCode, strUnitNo)
                    If dtNonOutlayCode.Rows.Count = 0 Then
                        Dim tmpAcmWordNum As String
                        Dim tmpCBDgSelect As HtmlControls.HtmlInputCheckBox
                        Dim i As Integer
                        ' Only earlier rows exist while binding is in progress. A later row with
                        ' the same voucher number is locked when it binds (below).
                        For i = 0 To e.Item.ItemIndex - 1
                            tmpAcmWordNum = CType(DataGrid2.Items(i).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip
                            tmpCBDgSelect = CType(DataGrid2.Items(i).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If tmpAcmWordNum = strtmpWordNum Then
                                tmpCBDgSelect.Disabled = True
                                tmpCBDgSelect.Checked = False
                            End If
                        Next
                        ' The row is locked and unticked, and the title attribute shows the reason
                        ' as a tooltip.
                        cb.Disabled = True
                        cb.Attributes.Add("title", "未設定計畫或用途別名稱，無法支領")
                        cb.Checked = False
                    End If
                Else
                    ' A row missing the plan name is forced enabled and ticked, even if an earlier
                    ' row of the same voucher was locked; the loop below can still lock it.
                    cb.Disabled = False
                    cb.Checked = True
                End If
            End If
            ' A row of a voucher that an earlier row locked is locked and unticked with it.
            For Each prev As DataGridItem In DataGrid2.Items
                If CType(prev.FindControl("lbtn_acmWordNum"), LinkButton).ToolTip = strtmpWordNum AndAlso CType(prev.FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox).Disabled Then
                    cb.Disabled = True
                    cb.Checked = False
                End If
            Next

            ' The voucher number is written onto the checkbox and passed to the client-side
            ' checkAll function when it is clicked.
            cb.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            cb.Attributes.Add("onclick", "checkAll('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")

        End If
    End Sub
#End Region

#Region "設定編號"
    ''' <summary>
    ''' The row index is read from the sender's CssClass through late binding, so a non-numeric
    ''' class value fails the conversion.
    ''' </summary>
    Protected Sub BtnSetCode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer
        Dim strAcmWordNum As String

        ''抓資料
        index = sender.cssclass
        strAcmWordNum = CType(DataGrid2.Items(index).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip

        ' Sends the row's voucher number to the pay page. Response.Redirect ends the current
        ' response here.
        Response.Redirect("../UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=" & strAcmWordNum)

    End Sub
#End Region

#Region "處理掃描"
    ''' <summary>
    ''' Handles one scan.
    ''' </summary>
    Private Sub txt_acmWordNum_TextChanged(sender As Object, e As EventArgs) Handles txt_acmWordNum.TextChanged
        ' Must run before LoadGrid2Data rebinds the grid, because the ticked rows of the previous
        ' postback exist only in the grid items at this point.
        SaveGrid2Data()
        ' Looks up the scanned text, HTML-encoded, with status "2", number 0 and the year, code
        ' and phase from the query string.
        LoadGrid2Data(intDefYear, 0, "2", strCrCode, XSSHtmlEncode(txt_acmWordNum.Text, 0), strPhase)
        SumDataGrid2Data()

        ' Clearing the box and moving the focus back leaves the page ready for the next scan.
        txt_acmWordNum.Text = ""
        txt_acmWordNum.Focus()
    End Sub
#End Region

#Region "資料匯入"
    ''' <summary>
    ''' The ticked rows are gathered into the per-request table before it is stored.
    ''' </summary>
    Private Sub btn_Input_Click(sender As Object, e As EventArgs) Handles btn_Input.Click
        SaveGrid2DataChecked()

        ''*****準備資料轉到FrmProdPay.aspx頁面準備進行刷卡資料匯入*****
        Dim strKey As String = System.Guid.NewGuid.ToString()

        ' Each export gets its own Session slot under a new GUID, so several exports in one
        ' session do not overwrite each other.
        Session(strKey) = objGrid2DT

        ' Only the key is written into the page; the table itself stays in Session on the server.
        txt_infoStream.Text = strKey


    End Sub
#End Region


End Class
