' Event handlers for a cash-return page that lists batches in DataGrid1 and detail lines in
' DataGrid2. Changing the sort, filter or roster drop-downs rebinds a grid; the sort and filter
' handlers also reset DataGrid1 to its first page with no row selected. A scan puts key rows in
' Session, ticks the matching DataGrid2 checkboxes and recounts the total boxes. Key and
' group-number rows are gathered in the shared objDT_KeyAndGroupNo table by CollectKeyAndGroupNo
' before UpdateAcpGroupNo writes them inside the caller's transaction. The reload button saves
' grid edits, rechecks differences and refreshes the count and money boxes from the database.
Imports ComponentArt.Web.UI
Imports System.Data.SqlClient

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region "排序 Option"
    ''' <summary>
    ''' An empty choice falls back to tmpUserList as the sort; any other value is HTML-encoded
    ''' before it reaches BindGrid1Data.
    ''' </summary>
    Private Sub ddl_Sort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddl_Sort.SelectedIndexChanged
        Dim tmpsort As String = ""
        If ddl_Sort.SelectedValue = "" Then
            tmpsort = tmpUserList
        Else
            tmpsort = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(ddl_Sort.SelectedValue)
        End If
        Me.BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpsort) '重新选择 一览表排序方法后,重新 绑定一览表 资料

        ' The page index and selection are reset after rebinding so no stale selection points into
        ' the re-sorted list.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub ddl_cashRoster_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_cashRoster.SelectedIndexChanged
        ' The totals are zeroed because the reloaded DataGrid2 rows start from their bound state
        ' rather than the previous roster's ticks.
        Me.LoadGrid2Data(intDefYear, 0, 2, Me.strModFlag, ddl_cashRoster.SelectedValue, False)
        TBCsmCnt.Text = "0"
        TBCsmMoney.Text = "0"
    End Sub

    Private Sub ddl_SortList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddl_SortList.SelectedIndexChanged
        BindDDLRosterData() '根据排序选择,绑定获取相应的出纳清单下拉列表
    End Sub

    Protected Sub txt_acmWordNum_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_acmWordNum.TextChanged
        ' The flag is set before any lookup, so it stays True even when the Session entry is
        ' missing.
        FromScanFlag = True
        Dim tmpDT As DataTable
        ' The scanned rows are expected as a DataTable kept in Session under the text entered
        ' here; any other text ticks nothing.
        tmpDT = TryCast(Session(txt_acmWordNum.Text), DataTable)
        If tmpDT IsNot Nothing Then SaveDataGrid2_ScanDT(tmpDT) '将扫描的数据 更新到 datagrid2中
        ' Totals are recounted even when nothing was ticked, so the boxes always match the current
        ' checkboxes.
        SumDataGrid2Data()
    End Sub

    ''' <summary>
    ''' For each scanned row, finds the first DataGrid2 line whose twelve key labels all equal the
    ''' row's key columns and ticks it. Returns the table it was given.
    ''' </summary>
    Private Function SaveDataGrid2_ScanDT(ByVal objDT_Scan As DataTable)
        Dim ManualFlag As Boolean
        ' In add or edit mode ticked boxes stay enabled so the user can still untick them; in any
        ' other mode a scanned tick is locked.
        If (Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit") Then
            ManualFlag = True
        Else
            ManualFlag = False
        End If
        With objDT_Scan
            For i = 0 To .Rows.Count - 1
                For j = 0 To DataGrid2.Items.Count - 1
                    Dim CBdgSelect As System.Web.UI.HtmlControls.HtmlInputCheckBox = CType(DataGrid2.Items(j).FindControl("CBdgSelect"), System.Web.UI.HtmlControls.HtmlInputCheckBox)
                    ' The And chain evaluates all twelve comparisons on every line. Each string
                    ' column value is compared numerically with Val of the label text, so a label
                    ' "007" matches a value "7".
                    If (.Rows(i).Item("acmYear") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcmYear"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acmNo") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcmNo"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acvNo") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acmNo1") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcmNo1"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acvNo1") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcvNo1"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acmNo2") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcmNo2"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acvNo2") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcvNo2"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acpPayYear") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcpPayYear"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acpPayNo") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcpPayNo"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acvSubNo") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcvSubNo"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acpPayNo1") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcpPayNo1"), System.Web.UI.WebControls.Label).Text) And _
                       (.Rows(i).Item("acvSubNo1") & "") = Val(CType(DataGrid2.Items(j).FindControl("LBdgAcvSubNo1"), System.Web.UI.WebControls.Label).Text) Then
                        If Not CBdgSelect Is Nothing AndAlso Not CBdgSelect.Disabled Then   'a locked line stays as it is
                            CBdgSelect.Checked = True
                            CBdgSelect.Disabled = IIf(ManualFlag, False, True)
                        End If
                        ' The search stops at the first matching line even when its box is
                        ' disabled, so a duplicate line further down is never ticked by the same
                        ' scanned row.
                        Exit For
                    End If
                Next
            Next
        End With
        Return objDT_Scan
    End Function

    ''' <summary>
    ''' Counts the ticked lines and adds their money labels after removing thousands separators,
    ''' e.g. "1,234" and "500" give 2 and 1734.
    ''' </summary>
    Private Sub SumDataGrid2Data()
        Dim I As Integer, SCount As Integer, SMoney As Double
        For I = 0 To DataGrid2.Items.Count - 1
            Dim CBdgSelect As System.Web.UI.HtmlControls.HtmlInputCheckBox = CType(DataGrid2.Items(I).FindControl("CBdgSelect"), System.Web.UI.HtmlControls.HtmlInputCheckBox)
            Dim LBdgMoney As System.Web.UI.WebControls.Label = CType(DataGrid2.Items(I).FindControl("LBdgMoney"), System.Web.UI.WebControls.Label)
            ' Every DataGrid2 item is expected to hold both CBdgSelect and LBdgMoney.
            If CBdgSelect.Checked Then
                SCount += 1
                SMoney += Val(Replace(LBdgMoney.Text, ",", ""))
            End If
        Next
        Me.TBCsmCnt.Text = SCount
        Me.TBCsmMoney.Text = SMoney
    End Sub
#End Region

#Region "一览表查询过滤"
    ''' <summary>
    ''' Changing the pass filter rebinds with the tmpUserList sort rather than the current ddl_Sort
    ''' choice.
    ''' </summary>
    Private Sub ddl_PassFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_PassFlag.SelectedIndexChanged
        '一览表查询过滤,绑定数据
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
#End Region

#Region "Update AcpGroupNo"
    ''' <summary>
    ''' Adds one row per distinct acmYear, acmNo, acpPayYear and acpPayNo to objDT_KeyAndGroupNo.
    ''' When the key is already present, the first row's acpGroupNo is kept and the new one is
    ''' ignored.
    ''' </summary>
    Private Sub CollectKeyAndGroupNo(ByVal acmYear As Integer, ByVal acmNo As Integer, ByVal acpPayYear As Integer, ByVal acpPayNo As Integer, Optional ByVal acpGroupNo As String = Nothing)
        Dim blnAddState As Boolean = True
        With objDT_KeyAndGroupNo
            For i As Integer = 0 To .Rows.Count - 1
                If .Rows(i).Item("acmYear") = acmYear And _
                   .Rows(i).Item("acmNo") = acmNo And _
                   .Rows(i).Item("acpPayYear") = acpPayYear And _
                   .Rows(i).Item("acpPayNo") = acpPayNo Then
                    '相同记录不再Add
                    blnAddState = False
                    Exit For
                End If
            Next
        End With
        ' Only the row creation is guarded; an error there is shown to the user rather than raised
        ' to the caller.
        Try
            If blnAddState = True Then
                Dim ObjDR As DataRow = objDT_KeyAndGroupNo.NewRow
                ObjDR("acmYear") = acmYear
                ObjDR("acmNo") = acmNo
                ObjDR("acpPayYear") = acpPayYear
                ObjDR("acpPayNo") = acpPayNo
                ObjDR("acpGroupNo") = acpGroupNo
                objDT_KeyAndGroupNo.Rows.Add(ObjDR)
            End If
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes each collected key with its group number through the caller's connection and
    ''' transaction. Returns "Y" when all updates, or none with an empty table, report "Y".
    ''' </summary>
    Private Function UpdateAcpGroupNo(ByRef sqlConn As SqlClient.SqlConnection, ByRef sqlTran As SqlClient.SqlTransaction, Optional ByVal OldAcpGroupNo As String = Nothing) As String
        UpdateAcpGroupNo = "Y"
        With objDT_KeyAndGroupNo
            For i As Integer = 0 To .Rows.Count - 1
                Dim acmYear As Integer = Val(.Rows(i).Item("acmYear") & "")
                Dim acmNo As Integer = Val(.Rows(i).Item("acmNo") & "")
                Dim acpPayYear As Integer = Val(.Rows(i).Item("acpPayYear") & "")
                Dim acpPayNo As Integer = Val(.Rows(i).Item("acpPayNo") & "")
                ' A DBNull group number becomes an empty string here.
                Dim acpGroupNo As String = .Rows(i).Item("acpGroupNo") & ""
                If DB.Cash.DAT.BaseCash.UpdateActPayGroupNoData(acmYear, acmNo, acpPayYear, acpPayNo, acpGroupNo, OldAcpGroupNo, Nothing, sqlConn, sqlTran) <> "Y" Then
                    UpdateAcpGroupNo = "N"
                    ' The loop stops at the first failure, so later rows are not attempted and
                    ' earlier updates remain in the caller's transaction.
                    Exit For
                End If
            Next '次数比较完了
        End With
    End Function
#End Region
#Region "已回过磁性媒体退票"
    Public Property ReloadState As Boolean
        Get
            Return ReloadFlag
        End Get
        Set(ByVal Value As Boolean)
            ReloadFlag = Value
        End Set
    End Property

    Protected Sub btn_Reload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Reload.Click
        ReloadState = True  '重新读取后的Check Flag

        ' DetailPass is True only in modification mode "2".
        If strModFlag = "2" Then
            ViewState("DetailPass") = True
        Else
            ViewState("DetailPass") = False
        End If


        ' Grid edits are saved before the reload so the difference check below sees them.
        SaveGrid2Data() '重新读取前,先检查是否修改了数据
        Dim intCsmNo As Integer
        ' With an empty grid or no row selected intCsmNo becomes 0. Otherwise the selected row's
        ' third cell must hold a number.
        intCsmNo = If(DataGrid1.Items.Count = 0 OrElse DataGrid1.SelectedIndex < 0, Nothing, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)

        ' In mode "2" the check always runs as "edit"; otherwise it uses the page's current work
        ' status.
        If strModFlag = "2" Then
            BIZ.Cash.DAT.CachChange.CheckDiffrenceData(strCsmKind, intDefYear, intCsmNo, "1", "edit")
        Else
            BIZ.Cash.DAT.CachChange.CheckDiffrenceData(strCsmKind, intDefYear, intCsmNo, "1", ViewState("strWorkStatus"))
        End If

        '如果cnt和money不同，置换buffer
        Dim cashdata As DataTable = DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmBatchNo.ToolTip, "1", Nothing, Nothing, Nothing)

        ' With no row returned, the count and money boxes keep their previous values.
        If cashdata.Rows.Count > 0 Then
            TBCsmCnt.Text = cashdata.Rows(0).Item("CNT").ToString
            Dim TotalMoneys As Decimal = 0
            ' A money value that does not parse leaves TotalMoneys at 0. The "#,0" format drops
            ' decimals with grouping, so 1234567.4 shows as "1,234,567".
            Decimal.TryParse(cashdata.Rows(0).Item("totalMoney").ToString, TotalMoneys)
            TBCsmMoney.Text = TotalMoneys.ToString("#,0")
        End If
    End Sub
#End Region

End Class
