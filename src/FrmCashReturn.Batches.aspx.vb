Imports System.Data.SqlClient
Imports System.Data
Imports ToolsFun.WebMsgFun
Imports ToolsFun.MsDbFun
Imports DB.Base.BIZ
Imports DB.Cash.DAT
Imports BIZ.Cash.DAT
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports InformationSecurityDefense.Defense_XSS

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds a comma-separated list of single-quoted csCode values from the given table. For
    ''' example, rows "A1" and "B2" give "'A1','B2'". A null code becomes an empty quoted item
    ''' because of the &amp; "".
    ''' </summary>
    Public Function GetCsCodeListData(ByVal objDT As DataTable) As String
        Dim strCsCodeList As String = ""
        If objDT.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To objDT.Rows.Count - 1
                ' Every item gets a trailing comma, so the list always ends with one extra comma
                ' that is cut off after the loop.
                strCsCodeList = strCsCodeList & "'" & objDT.Rows(i)("csCode") & "" & "'" & ","
            Next
        End If

        If strCsCodeList <> "" Then
            ' Drops the final comma, e.g. "'A1','B2'," becomes "'A1','B2'".
            If Microsoft.VisualBasic.Right(strCsCodeList, 1) = "," Then
                strCsCodeList = Mid(strCsCodeList, 1, strCsCodeList.Length - 1)
            End If
        Else
            ' With no rows the result is a single empty quoted value rather than an empty string,
            ' so callers always get at least one list item.
            strCsCodeList = "''"
        End If

        Return strCsCodeList
    End Function
    ''' <summary>
    ''' Uses the same quoting and trimming as GetCsCodeListData, but over the crCode column of the
    ''' page-level objDT_CashKindUser table. That table must be filled before this is called.
    ''' </summary>
    Public Function GetCrCodeListData() As String
        Dim strCrCodeList As String = ""
        If objDT_CashKindUser.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To objDT_CashKindUser.Rows.Count - 1
                strCrCodeList = strCrCodeList & "'" & objDT_CashKindUser.Rows(i)("crCode") & "" & "'" & ","
            Next
        End If

        If strCrCodeList <> "" Then
            If Microsoft.VisualBasic.Right(strCrCodeList, 1) = "," Then
                strCrCodeList = Mid(strCrCodeList, 1, strCrCodeList.Length - 1)
            End If
        Else
            strCrCodeList = "''"
        End If

        Return strCrCodeList
    End Function
    ''' <summary>
    ''' Quotes and joins the cupCskUser column of objCashKindPassDT in the same way. An empty table
    ''' gives "''".
    ''' </summary>
    Public Function GetCreateUserData() As String
        Dim strCsCodeList As String = ""
        If objCashKindPassDT.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To objCashKindPassDT.Rows.Count - 1
                strCsCodeList = strCsCodeList & "'" & objCashKindPassDT.Rows(i)("cupCskUser") & "" & "'" & ","
            Next
        End If

        If strCsCodeList <> "" Then
            If Microsoft.VisualBasic.Right(strCsCodeList, 1) = "," Then
                strCsCodeList = Mid(strCsCodeList, 1, strCsCodeList.Length - 1)
            End If
        Else
            strCsCodeList = "''"
        End If

        Return strCsCodeList
    End Function
    ''' <summary>
    ''' Quotes and joins the 可視單位 column of objCashKindDT in the same way. An empty table gives
    ''' "''".
    ''' </summary>
    Public Function GetSelDepData() As String
        Dim strSelDepList As String = ""

        If objCashKindDT.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To objCashKindDT.Rows.Count - 1
                strSelDepList = strSelDepList & "'" & objCashKindDT.Rows(i)("可視單位") & "" & "'" & ","
            Next
        End If

        If strSelDepList <> "" Then
            If Microsoft.VisualBasic.Right(strSelDepList, 1) = "," Then
                strSelDepList = Mid(strSelDepList, 1, strSelDepList.Length - 1)
            End If
        Else
            strSelDepList = "''"
        End If

        Return strSelDepList
    End Function

    ''' <summary>
    ''' Runs after the click and grid event handlers, so it acts on what they left behind: ViewState
    ''' strWorkStatus, BindFlag, intAddNo and FromScanFlag. It binds the main grid, picks and marks
    ''' the selected row, fills the edit fields and loads the detail grid. The order matters: the
    ''' main grid is bound first so that Items and SelectedIndex are current before any row is read.
    ''' </summary>
    Private Sub FrmCashReturn_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' BindGrid1Data only sets the DataSource and raises BindFlag, so the main grid is bound
        ' once here, after all handlers have run.
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' After a search, BtnSearch_Click has reset the grid to page 0 with no selection.
        ' CheckGrid1IndexValide then turns that -1 into 0, so the first row is shown.
        If Me.ViewState("strWorkStatus") = "search" Then
            BindGrid1Data(parCsCode:=tmpUserList)
            Me.ViewState("strWorkStatus") = ""

            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' Writing "V" into cell 0 marks the selected row in place of its link button.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Cell 2 supplies the key passed as csmNo. The LBSort ToolTip is split on commas.
                ' The first part, wrapped in quotes, becomes the code filter. The second part goes
                ' to LoadGrid2Data in the slot that add mode fills from ddl_cashRoster. A ToolTip
                ' with no comma makes the (1) index throw.
                GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, parCsCode:="'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                LoadGrid2Data(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, "1", strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), False)
            Else
                ' No rows found, so the detail grid is emptied.
                DataGrid2.DataSource = Nothing
                DataGrid2.DataBind()
            End If

            BtnSaveStatus()
        Else
            ' Browse mode covers first load, paging, cancel, save, delete and print, meaning every
            ' status except add and edit.
            If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    ' BtnSave_Click sets intAddNo to the csmNo of a newly added batch.
                    ' MoveToCurrentData then pages to that row and selects it. The value is reset
                    ' so later postbacks do not jump back to it.
                    If intAddNo <> 0 Then
                        MoveToCurrentData(intAddNo, Nothing, Nothing, Nothing, Nothing, tmpUserList)
                        intAddNo = 0
                    Else
                        GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, parCsCode:="'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                    End If

                    ' This reads SelectedIndex after any rebind done by MoveToCurrentData, so it
                    ' refers to the newly selected row.
                    LoadGrid2Data(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, "1", strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), False)
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Else
                    ' With an empty grid the fields are cleared and both pass checkboxes are
                    ' locked, because no batch exists to approve.
                    TxtClear()

                    DataGrid2.DataSource = Nothing
                    DataGrid2.DataBind()

                    CBAccPassFlag.Enabled = False
                    CBAccUnitPassFlag.Enabled = False
                End If

                ' Resets the status so that the next postback starts in plain browse mode.
                Me.ViewState("strWorkStatus") = ""
                BtnSaveStatus()
            Else
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                    If Me.ViewState("strWorkStatus") = "edit" Then
                        ' FromScanFlag is set by BtnSave_Click when validation fails. In that case
                        ' the detail grid is not reloaded, so the user's unsaved lines stay as
                        ' they were.
                        If FromScanFlag = False Then
                            ' The mode argument is 1 when ViewState DetailPass is True and 3
                            ' otherwise. DetailPass is cleared right after, so it affects only one
                            ' render.
                            LoadGrid2Data(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, IIf(Me.ViewState("DetailPass") = True, 1, 3), strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), CBool(Me.ViewState("DetailPass")))
                        End If

                        Me.ViewState("DetailPass") = False
                    Else
                        If FromScanFlag = False Then
                            ' Add mode loads details with batch number 0 and mode 2, keyed by the
                            ' roster currently chosen in the dropdown.
                            LoadGrid2Data(intDefYear, 0, 2, strModFlag, Me.ddl_cashRoster.SelectedValue, False)
                        End If
                    End If
                Else
                    If Me.ViewState("strWorkStatus") = "edit" Then
                        If FromScanFlag = False Then
                            DataGrid2.DataSource = ""
                            DataGrid2.DataBind()
                        End If
                    Else
                        If FromScanFlag = False Then
                            LoadGrid2Data(intDefYear, 0, 2, strModFlag, Me.ddl_cashRoster.SelectedValue, False)
                        End If
                    End If

                End If
            End If
        End If

        ' In add and edit modes the buttons were already set by BtnAddStatus, so CheckBtnFun runs
        ' only in browse mode.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If
    End Sub

    ''' <summary>
    ''' When rows exist, buttons stay as BtnSaveStatus set them. With no rows, Edit and Delete are
    ''' turned off because there is nothing to act on.
    ''' </summary>
    Private Sub CheckBtnFun()
        If DataGrid1.Items.Count > 0 Then
        Else
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Switches the form to editing: Save and Cancel are the only main buttons left on, and the
    ''' dates and memo become editable. It ends with GetCurrentIndex, which records page and row so
    ''' DataGrid1_SelectedIndexChanged can hold the selection while editing.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        btnDetailPass.Enabled = False

        TBCsmSDate.Enabled = True
        TBCsmEDate.Enabled = True
        TBMemo.Enabled = True
        ' Only a new batch starts with both pass flags cleared and the scan button available.
        If Me.ViewState("strWorkStatus") = "add" Then
            CBAccUnitPassFlag.Checked = False
            CBAccPassFlag.Checked = False
            ibtn_FromScan.Disabled = False
        End If

        ' Roster and category dropdowns can be changed only when the status is not edit, so an
        ' existing batch keeps its roster and category. In edit, the scan button stays available
        ' only when strModFlag is "4".
        If Me.ViewState("strWorkStatus") <> "edit" Then
            ddl_cashRoster.Enabled = True
            ddl_SortList.Enabled = True
        Else
            ddl_cashRoster.Enabled = False
            ddl_SortList.Enabled = False
            If strModFlag = "4" Then
                ibtn_FromScan.Disabled = False
            Else
                ibtn_FromScan.Disabled = True
            End If

        End If
        ddl_Sort.Enabled = False
        DDLSortMonth.Enabled = False
        btn_Reload.Enabled = True

        ' When ViewState DetailPass is True, the account pass checkbox is locked.
        If Me.ViewState("DetailPass") = True Then
            CBAccPassFlag.Enabled = False
        Else
            CBAccPassFlag.Enabled = True
        End If

        If strModFlag <> "2" Then TXTpassDate.Enabled = False Else TXTpassDate.Enabled = True

        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Puts the form back in browse layout. A batch with either pass flag checked cannot be edited
    ''' or deleted. When strModFlag is "2" or "5", Add and Edit are always off, but Delete still
    ''' follows the pass flags. btnDetailPass, btn_Reload and TXTpassDate are enabled only when
    ''' strModFlag is "2".
    ''' </summary>
    Private Sub BtnSaveStatus()
        If CBAccPassFlag.Checked = True Or CBAccUnitPassFlag.Checked = True Then
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        Else
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        End If
        BtnAdd.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        TBCsmSDate.Enabled = False
        TBCsmEDate.Enabled = False
        TBMemo.Enabled = False
        If strModFlag <> "2" Then btnDetailPass.Enabled = False Else btnDetailPass.Enabled = True
        If strModFlag = "2" Or strModFlag = "5" Then
            BtnAdd.Enabled = False
            BtnEdit.Enabled = False
        End If

        ddl_cashRoster.Enabled = False
        ddl_Sort.Enabled = True
        DDLSortMonth.Enabled = True
        ddl_SortList.Enabled = False
        txt_acmWordNum.Text = ""
        ibtn_FromScan.Disabled = True
        If strModFlag = "2" Then btn_Reload.Enabled = True Else btn_Reload.Enabled = False

        If strModFlag <> "2" Then TXTpassDate.Enabled = False Else TXTpassDate.Enabled = True
    End Sub

    ''' <summary>
    ''' With parReSetFlag True (a new batch), both dates default to today in ROC form. The account
    ''' pass flag is then pre-checked only when strAutoPass is "1". With False, dates and both flags
    ''' are blanked. Either way TBCsmBatchNo.ToolTip, which holds the csmNo key that deletes use, is
    ''' emptied.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        If parReSetFlag = True Then
            TBCsmSDate.Text = WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            TBCsmEDate.Text = WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            If strAutoPass = "1" Then
                CBAccPassFlag.Checked = True
            Else
                CBAccPassFlag.Checked = False
            End If
        Else
            TBCsmSDate.Text = ""
            TBCsmEDate.Text = ""
            CBAccPassFlag.Checked = False
            CBAccUnitPassFlag.Checked = False
        End If

        CBAccPassFlag.ToolTip = ""
        CBAccUnitPassFlag.ToolTip = ""
        TBCsmYear.Text = intDefYear
        TBCsmBatchNo.Text = ""
        TBCsmBatchNo.ToolTip = ""
        TBCsmCnt.Text = 0
        TBCsmMoney.Text = 0
        TBMemo.Text = ""
        LBFK_VisaNo.Text = ""
        ddl_SortList.SelectedIndex = -1

        ' The roster list is rebuilt first, and only then is its selection cleared.
        BindDDLRosterData()
        ddl_cashRoster.SelectedIndex = -1
        txt_acmWordNum.Text = ""
    End Sub

    ''' <summary>
    ''' Detail columns 1 and 2 are hidden only while adding or editing with strModFlag other than
    ''' "2"; they show in every other case. Callers must set strWorkStatus before calling this.
    ''' </summary>
    Public Sub SetGrid2ColoumnsDisable()
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
            If strModFlag <> "2" Then
                DataGrid2.Columns(1).Visible = False
                DataGrid2.Columns(2).Visible = False
            Else
                DataGrid2.Columns(1).Visible = True
                DataGrid2.Columns(2).Visible = True
            End If
        Else
            DataGrid2.Columns(1).Visible = True
            DataGrid2.Columns(2).Visible = True
        End If
    End Sub

    ''' <summary>
    ''' TxtClear empties TBCsmBatchNo.ToolTip, so the next csmNo for intDefYear is reserved from
    ''' CashMain1 after it and stored in that ToolTip. BtnSave_Click later copies this value into
    ''' intAddNo.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        objDT_KeyAndGroupNo.Rows.Clear()

        Me.ViewState("strWorkStatus") = "add"
        SetGrid2ColoumnsDisable()
        TxtClear(True)
        TBCsmBatchNo.ToolTip = GetDbTableYearInc("CashMain1", "csmYear", intDefYear, "csmNo", 1, False, Nothing, Nothing)

        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()
    End Sub

    ''' <summary>
    ''' Edit requires a selected row within the current page's items. For strCsmKind "0" or "1",
    ''' SaveGrid2Data runs before the status switches to edit.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Show("請點選一筆資料。")
                Exit Sub
            Else
                objDT_KeyAndGroupNo.Rows.Clear()

                If strCsmKind = "0" OrElse strCsmKind = "1" Then
                    SaveGrid2Data()
                End If

                Me.ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
                SetGrid2ColoumnsDisable()
            End If
        Else
            Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' The status "cancel" is treated as browse mode by PreRender. Reloading the grid from the
    ''' database drops any unsaved changes, and PreRender then resets the status.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"
        SetGrid2ColoumnsDisable()

        DisableGrid1LinkBtn()
        BindGrid1Data(parCsCode:=tmpUserList)
        BtnSaveStatus()
    End Sub

    ''' <summary>
    ''' When strModFlag is not "2", a zero count blocks saving. The count checked is the one shown
    ''' before CheckAllInputData recomputes it from the detail rows.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        If strModFlag <> "2" Then
            If Val(TBCsmCnt.Text) = 0 Then
                Show("您尚未選取任何欲撥還的資料!")
                Exit Sub
            End If
        End If
        SaveGrid2Data()

        DisableGrid1LinkBtn()
        Dim strMsg As String = CheckAllInputData()

        If strMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                ' Edits with strModFlag "4" go through UpdateEditData. All others run
                ' SaveGrid2Data2 and then UpdateEditData_ByPassUser. A result of "N" exits with
                ' the status unchanged, so the form stays in edit.
                If strModFlag = "4" Then
                    If UpdateEditData() = "N" Then Exit Sub
                Else
                    SaveGrid2Data2()
                    If UpdateEditData_ByPassUser() = "N" Then Exit Sub
                End If
            Else
                If Me.ViewState("strWorkStatus") = "add" Then
                    If UpdateAddData() = "N" Then Exit Sub
                    ' Passes the csmNo reserved in BtnAdd_Click to PreRender. The grid is reset to
                    ' page 0 with no selection so that MoveToCurrentData can choose the page
                    ' itself.
                    intAddNo = TBCsmBatchNo.ToolTip
                    ClearGrid1Index()
                End If
            End If

            ' PreRender treats the status "save" as browse mode and then clears it.
            Me.ViewState("strWorkStatus") = "save"
            TXTpassDate.Text = ""
            SetGrid2ColoumnsDisable()

            BindGrid1Data(parCsCode:=tmpUserList)

            BtnSaveStatus()
        Else
            FromScanFlag = True     'the lines stay as the user left them
            Show(strMsg)
        End If
    End Sub

    ''' <summary>
    ''' UpdateDeleteData removes the batch whose csmNo is held in TBCsmBatchNo.ToolTip. Its "Y"/"N"
    ''' result is not checked, and the grid is reloaded either way.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        objDT_KeyAndGroupNo.Rows.Clear()
        If strCsmKind = "0" OrElse strCsmKind = "1" Then
            SaveGrid2Data()
        End If

        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            UpdateDeleteData()

            ' Removing the only row on a later page steps back one page, e.g. page index 2 with
            ' one item goes to 1, so the grid does not open on an empty page.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            BindGrid1Data(parCsCode:=tmpUserList)
            Me.ViewState("strWorkStatus") = ""
        Else
            Show("無資料可刪除")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The grid is reset to page 0 with no selection. PreRender then reloads it and selects the
    ''' first row.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        Me.ViewState("strWorkStatus") = "search"

        ClearGrid1Index()
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

    ''' <summary>
    ''' A non-empty ddl_PassFlag adds a filter that treats a null csmPassFlag as '0'. A non-empty
    ''' ddl_Sort value, quoted, replaces parCsCode. The month comes from DDLSortMonth and the find
    ''' text from TBFindSql. This only sets the DataSource; PreRender does the binding.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        If ddl_PassFlag.SelectedValue <> Nothing Then
            parWhereTxt += " AND ISNULL(csmPassFlag,'0') ='" + XSSHtmlEncode(ddl_PassFlag.SelectedValue, 0) + "' "
        End If
        Dim dt As DataTable = LoadGrid1Data(parCsmNo, parCsmSDate, parCsmEDate, parCsmCnt, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, parCsmMonth:=XSSHtmlEncode(DDLSortMonth.SelectedValue, 0), parCreateUser:=parCreateUser, parCsCode:=IIf(XSSHtmlEncode(ddl_Sort.SelectedValue, 0) <> "", "'" + XSSHtmlEncode(ddl_Sort.SelectedValue, 0) + "'", parCsCode), parFind:=TBFindSql.Value)

        DataGrid1.DataSource = dt
        BindFlag = True
    End Sub


    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmUnitNo As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parFind As String = Nothing) As DataTable
        ' Adds the page's intDefYear and strCsmKind to every main-table query.
        Return ActCashDT.GetCashMain1DT(intDefYear, strCsmKind, parCsmNo, parCsmSDate, parCsmEDate, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, parCsmUnitNo, parCsmMonth, parCreateUser, parCsCode, parFind)
    End Function

    '動態設定grid1.pager總colspan
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row is a single cell stretched across the grid's 11 columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 11)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' Cell 3 holds a western-year date that is shown in ROC form after HTML encoding.
            e.Item.Cells(3).Text = WDateToCDate(XSSHtmlEncode(e.Item.Cells(3).Text, 0))
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While adding, editing or searching, a row click is undone by restoring the index that
        ' GetCurrentIndex saved.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
            Exit Sub
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Page changes are ignored in add, edit and search modes, so the row being worked on stays
        ' in view.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data(parCsCode:=tmpUserList)
        End If
    End Sub

    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Grid link buttons are enabled only in browse mode. Cell 0 of each item must hold a
    ''' LinkButton as its first control, or the cast throws.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Clamps the selection into range, e.g. index 7 with 5 items becomes 4 and -1 becomes 0.
    ''' Callers run it only when items exist.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the batch for the given csmNo and shows its first row. When nothing matches, the
    ''' fields keep their current values.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        Dim dtTemp As DataTable

        dtTemp = LoadGrid1Data(parCsmNo, parCsmDate, , , , , parWhereTxt:=parWhereTxt, parOrderTxt:=parOrderTxt, parCsCode:=parCsCode)
        With dtTemp
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With
    End Sub
End Class
