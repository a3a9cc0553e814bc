' Loads candidate voucher lines for a cash return batch, captures the chosen lines in objGrid2DT,
' and saves them as a new batch in one database transaction. LoadGrid2Data picks a query by
' strCsmKind, ViewState("strWorkStatus") and whether a voucher is already chosen. It shows the
' full result in DataGrid2 and copies the rows with OrderFlag '1' into objGrid2DT. SaveGrid2Data
' appends the checked DataGrid2 rows to objGrid2DT and numbers them. UpdateAddData writes whatever
' objGrid2DT holds under a new batch, collecting group keys into objDT_KeyAndGroupNo for kinds "0"
' and "1". TBSearchSql jumps to an existing batch.
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.UI.WebControls

Imports ComponentArt.Web.UI
Imports ToolsFun
Imports DB.Cash.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports MyDBTools.MsDbFun
Imports BIZ.Cash.DAT
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT
Imports DB.ActToOldAcc.BIZ
Imports System.Web.UI

Imports InformationSecurityDefense

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Opens its own connection and transaction and returns "Y" only when every step reaches
    ''' Commit. Any "N" result or exception rolls everything back and returns "N"; exception
    ''' messages are shown through WebMsgFun.Show rather than rethrown.
    ''' </summary>
    Private Function UpdateAddData()
        '出納-保管款撥還
        Dim mycn As SqlClient.SqlConnection = NewConn()
        mycn.Open()
        Dim mycm As SqlClient.SqlCommand = mycn.CreateCommand
        mycm.CommandType = CommandType.Text
        Dim mytran As SqlClient.SqlTransaction
        mytran = mycn.BeginTransaction
        mycm.Connection = mycn
        ' The command and every helper call receive mytran together with mycn, because SqlClient
        ' rejects commands on a connection with a pending transaction unless they carry that
        ' transaction.
        mycm.Transaction = mytran
        Dim flgChk As Boolean = True

        Try

            ' From here on the numeric batch key is read from TBCsmBatchNo.ToolTip, while
            ' TBCsmBatchNo.Text holds the displayed batch number.
            TBCsmBatchNo.Text = GetNewCsmBatchNo(intDefYear, flgChk, mycn, mytran)
            ' The line count is objGrid2DT.Rows.Count, and the amount has its thousands commas
            ' stripped, so "12,500" becomes 12500.
            Dim strSaveResult As String = BaseCash.InsertCashMain1Data(intDefYear, CInt(TBCsmBatchNo.ToolTip), strCsmKind, TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text, objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")), Nothing, Nothing, 0, True, strLoginUserName, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, , mytran, mycn)
            If strSaveResult = "Y" Then
                'For 抽取參數
                Dim strSortList As String = ""   '排序選項字串
                strSortList = ddl_SortList.SelectedValue
                '取得本單位-經費別-經辦人員(可開單人員)-年度-撥還別-之可開單年度敘件編號
                Dim OrderNo As Integer = DB.Cash.DAT.CtrlSet.GetMaxCnOrderNoData("1", strCsmKind, strDefUserName, intDefYear, strSortList, ddl_cashRoster.SelectedValue, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' Example: intDefYear 99 and OrderNo 7 give "099" & "007" = "099007". Right keeps
                ' only the last three digits of each part, so an OrderNo of 1234 would contribute
                ' "234".
                Dim NewCnOrderNo As String = Right("0" & intDefYear, 3) & Right("000" & OrderNo, 3)
                strSaveResult = DB.Cash.DAT.CtrlSet.InsertCashOrderNoData(strSortList, "1", strCsmKind, CInt(TBCsmBatchNo.ToolTip), intDefYear, OrderNo, NewCnOrderNo, Nothing, mycn, mytran)
                If strSaveResult <> "Y" Then
                    mytran.Rollback() : Return "N"
                End If
                Dim inti As Integer
                ' Cleared so that UpdateAcpGroupNo below sees only keys collected from this
                ' batch's lines.
                objDT_KeyAndGroupNo.Rows.Clear()
                With objGrid2DT
                    For inti = 0 To .Rows.Count - 1
                        ' Each objGrid2DT row becomes one detail line, and blank or null cells
                        ' become 0 through Val of the value concatenated with "".
                        DB.Cash.DAT.BaseCash.InsertCashDtl1Data(intDefYear, CInt(TBCsmBatchNo.ToolTip), CInt(Val(.Rows(inti).Item("acmYear") & "")), CInt(Val(.Rows(inti).Item("acmNo") & "")), CInt(Val(.Rows(inti).Item("acvNo") & "")), CInt(Val(.Rows(inti).Item("acmNo1") & "")), CInt(Val(.Rows(inti).Item("acvNo1") & "")), CInt(Val(.Rows(inti).Item("acmNo2") & "")), CInt(Val(.Rows(inti).Item("acvNo2") & "")), CInt(Val(.Rows(inti).Item("acpPayYear") & "")), CInt(Val((.Rows(inti).Item("acpPayNo") & ""))), CInt(Val((.Rows(inti).Item("acvSubNo") & ""))), CInt(Val((.Rows(inti).Item("acmNoPrv") & ""))), CInt(Val((.Rows(inti).Item("FK_DetailNo") & ""))), Nothing, mytran, mycn, , , , , , , CInt(Val((.Rows(inti).Item("acpPayNo1") & ""))), CInt(Val((.Rows(inti).Item("acvSubNo1") & "")))) '無法振替轉帳
                        If strCsmKind = "0" OrElse strCsmKind = "1" Then
                            ' The key uses acmNoPrv when it is positive and acmNo otherwise, so
                            ' acmNoPrv 0 with acmNo 15 collects 15. Here the displayed batch
                            ' number is passed along.
                            CollectKeyAndGroupNo(CInt(Val(.Rows(inti).Item("acmYear") & "")), CInt(IIf(Val(.Rows(inti).Item("acmNoPrv") & "") > 0, Val(.Rows(inti).Item("acmNoPrv") & ""), Val(.Rows(inti).Item("acmNo") & ""))), CInt(Val((.Rows(inti).Item("acpPayYear") & ""))), CInt(Val((.Rows(inti).Item("acpPayNo") & ""))), TBCsmBatchNo.Text)
                        End If
                    Next
                    If strCsmKind = "0" OrElse strCsmKind = "1" Then
                        ' Only kinds "0" and "1" collect keys, so only they update group numbers,
                        ' and a non-"Y" result aborts the whole save.
                        strSaveResult = UpdateAcpGroupNo(mycn, mytran, Nothing)
                        If strSaveResult <> "Y" Then
                            mytran.Rollback() : Return "N"
                        End If
                    End If
                End With

                ' These three steps run after all lines exist and before Commit, so they are
                ' committed or rolled back together with the batch.
                DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, CInt(TBCsmBatchNo.ToolTip), "1", mycm, mycn, mytran)
                SaveDetailNoInPayVisa(intDefYear, CInt(TBCsmBatchNo.ToolTip), mycm, mytran, mycn)
                ChkCsmBatchNo(Defense_XSS.XSSHtmlEncode(TBCsmBatchNo.Text, 0), intDefYear, CInt(TBCsmBatchNo.ToolTip), True, flgChk, mycn, mytran)
                mytran.Commit()
                Return "Y"
            Else
                mytran.Rollback() : Return "N"
            End If
        Catch ex As Exception
            ' The rollback happens before the message is shown, and Finally still releases the
            ' command and connection.
            mytran.Rollback()
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            ' Finally runs on every path, including the early Return "N" branches, so the
            ' connection is closed on each exit.
            mycm.Dispose()
            mycn.Close()
            mycn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Non-empty text opens the matching batch through MoveToCurrentData, using the hidden
    ''' TBFindSql value. The box is then reset to its prompt text, so the next entry differs from it
    ''' and raises TextChanged again.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TBSearchSql.TextChanged
        '開啟此單資料
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(0, TBSearchSql.Text, Nothing, TBFindSql.Value, Nothing, tmpUserList)
        End If
        TBSearchSql.Text = "尋找撥還批號"
    End Sub

    ''' <summary>
    ''' The chosen query is bound to DataGrid2 in full, while objGrid2DT is rebuilt from its
    ''' OrderFlag '1' rows before BindGrid2Data is called.
    ''' </summary>
    Private Sub LoadGrid2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parModFlag As String = "2", Optional ByVal parCrCode As String = Nothing, Optional ByVal parDetailPass As Boolean = False)
        '資料撥還
        Dim DT As DataTable
        Dim UserFlag As String = "0" '0:使用者可開單(計數內容的人)
        If parModFlag = "2" Then
            ' With parModFlag "2", a DataGrid1 row must be selected, because its creator label is
            ' read through Items(SelectedIndex). UserFlag becomes "1" when that creator's first
            ' cskStatus is "1". The queries receive the inverse: "0" for UserFlag "1", and "1"
            ' otherwise.
            Dim userDT As DataTable = DB.Cash.DAT.CtrlSet.GetCashKindUserDT(strCsmKind, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCreateUser"), Label).Text, , , )
            If userDT.Rows.Count > 0 Then
                If userDT.Rows(0)("cskStatus") & "" = "1" Then
                    UserFlag = "1" '1:使用者可開單(計數內容的人)    
                End If

            End If
        End If


        Dim strUserName As String = ""
        ' strUserName stays empty unless cbCskUser is checked. Status "3" then filters by the
        ' selected row's creator, and status "2" by the current user.
        If parStatus = "3" Then    '退貨審核時 挑選退貨者為操作條件
            If cbCskUser.Checked = True Then
                'For 抽取參數
                strUserName = CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCreateUser"), Label).Text
            End If
        ElseIf parStatus = "2" Then             '退貨填寫時 只顯示有退者為操作條件
            If cbCskUser.Checked = True Then
                'For 抽取參數
                strUserName = strDefUserName
            End If
        End If

        ' There is no Case Else. Any kind other than "0", "1" or "2" leaves DT as Nothing, and
        ' the row filter below then throws.
        Select Case strCsmKind                  '保管款科目撥還之項目
            Case "1"                                    '保管款撥還
                ' Outside add and edit, the query gets no user name or sort-list filter.
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                    '查詢時
                    DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                Else                                                                        '新增與編輯時
                    If ViewState("DetailPass") <> True Then                                        '是否已選定傳票

                        Dim strEditCrDate As String = "" '金資分開
                        If ViewState("strWorkStatus") = "edit" Then

                            Dim Index As Integer = 0
                            Index = DataGrid1.SelectedIndex
                            ' In edit, a SelectedIndex of -1 falls back to the first DataGrid1
                            ' row, and cell 3 of that row supplies the date compared below.
                            If Index = -1 Then Index = 0
                            strEditCrDate = StrToDate(DataGrid1.Items(Index).Cells(3).Text)
                        Else
                            strEditCrDate = Date.Today.ToString
                        End If


                        ' Add always takes the user-filtered query. Edit takes it only when the
                        ' row date is after the fixed cutoff; otherwise every line with status "1"
                        ' is loaded, unfiltered.
                        If ViewState("strWorkStatus") <> "edit" OrElse CDate(strEditCrDate) > CDate("2010/08/24") Then  '拿掉保管品 410  '金財分開後 拿掉代管現金420
                            DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, strUserName, IIf(UserFlag = "1", "0", "1"), "0", parCrCode, False, , SortFlag, "0", strCsmKind, Defense_XSS.XSSHtmlEncode(ddl_SortList.SelectedValue, 0), "1")
                        Else  ' 2010/09/01 有資料 顯示所有資料(含410保管品 小金額暫收;420代管現金)
                            DT = GetCashDtl1DT(parCsmYear, parCsmNo, "1", IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                        End If

                    Else            '有選定傳票後
                        DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                    End If

                End If
            Case "0"                                    '保管款金鑰結單
                ' When strCskStatus is not "1", the user-filtered query runs in every work status
                ' and passes parDetailPass through.
                If strCskStatus <> "1" Then

                    DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, strUserName, IIf(UserFlag = "1", "0", "1"), "0", parCrCode, parDetailPass, , SortFlag, "0", "0", Defense_XSS.XSSHtmlEncode(ddl_SortList.SelectedValue, 0), "1")   '金鑰結單未核准
                Else
                    If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                        DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                    Else
                        ' In add or edit, candidate lines come from GetCashDtlDT, limited by
                        ' strUnitFilter and tmpDepList.
                        DT = GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", Nothing, Nothing, Nothing, strUnitFilter, tmpDepList, strCsmKind, 0, "1", parCrCode, , False)
                    End If
                End If
            Case "2"                                    '保管款結單撥還
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                    '查詢時
                    DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                Else                                                                        '新增與編輯時
                    If ViewState("DetailPass") <> True Then                                        '是否已選定傳票
                        ' Before a voucher is chosen, the same unit and department-limited
                        ' candidate query is used as for kind "0".
                        DT = GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", Nothing, Nothing, Nothing, strUnitFilter, tmpDepList, strCsmKind, 0, "1", parCrCode, , SortFlag)
                    Else            '有選定傳票後
                        DT = GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, IIf(CBAccPassFlag.Checked = True, "1", "0"), , , , parModFlag, , "0", "0", parCrCode, False, , SortFlag, , , , "1")
                    End If

                End If
        End Select

        DataGrid2.DataSource = DT
        DataGrid2.DataBind()

        ' The filter is set after DataBind, so the grid still lists every row. Only the copy into
        ' objGrid2DT is restricted to OrderFlag '1', and the filter stays on DT.DefaultView.
        DT.DefaultView.RowFilter = " OrderFlag='1' "        '只取OrderFlag為1者
        ' Cleared first so a reload replaces the previous selection instead of adding to it.
        objGrid2DT.Clear()
        Dim inti As Integer
        With DT.DefaultView
            For inti = 0 To .Count - 1
                Dim drNewRow As DataRow = objGrid2DT.NewRow
                ' FK_DetailNo and acvMoney are not copied here, so these rows keep them null, and
                ' UpdateAddData reads the null FK_DetailNo as 0.
                drNewRow.Item("acmYear") = .Item(inti).Item("acmYear") & ""
                drNewRow.Item("acmNo") = .Item(inti).Item("acmNo") & ""
                drNewRow.Item("acvNo") = .Item(inti).Item("acvNo") & ""
                drNewRow.Item("acmNo1") = .Item(inti).Item("acmNo1") & ""
                drNewRow.Item("acvNo1") = .Item(inti).Item("acvNo1") & ""
                drNewRow.Item("acmNo2") = .Item(inti).Item("acmNo2") & ""
                drNewRow.Item("acvNo2") = .Item(inti).Item("acvNo2") & ""
                drNewRow.Item("acpPayYear") = .Item(inti).Item("acpPayYear") & ""
                drNewRow.Item("acpPayNo") = .Item(inti).Item("acpPayNo") & ""
                drNewRow.Item("acvSubNo") = .Item(inti).Item("acvSubNo") & ""
                drNewRow.Item("FK_VisaNo") = .Item(inti).Item("FK_VisaNo") & ""
                drNewRow.Item("acmNoPrv") = .Item(inti).Item("acmNoPrv") & ""
                drNewRow.Item("csmReturnFlag") = .Item(inti).Item("csmReturnFlag") & ""
                drNewRow.Item("acpPayNo1") = .Item(inti).Item("acpPayNo1") & ""
                drNewRow.Item("acvSubNo1") = .Item(inti).Item("acvSubNo1") & ""
                drNewRow.Item("tmp") = .Item(inti).Item("tmp") & ""
                objGrid2DT.Rows.Add(drNewRow)
            Next

        End With
        BindGrid2Data()
    End Sub

    ''' <summary>
    ''' Appends each checked DataGrid2 row to objGrid2DT without clearing it first. It then gives
    ''' every row lacking a detail number a new number above the current maximum.
    ''' </summary>
    Private Sub SaveGrid2Data()    '存進objGrid2DT DataTable
        Dim intMaxOriNo As Integer = 0
        With DataGrid2
            For inti As Integer = 0 To .Items.Count - 1
                ' Rows without the CBdgSelect control are skipped.
                Dim tmpChk As HtmlControls.HtmlInputCheckBox = .Items(inti).FindControl("CBdgSelect")
                If Not tmpChk Is Nothing Then
                    If tmpChk.Checked = True Then
                        '把Grid2有打等取的資料存進objGrid2DT
                        Dim drNewRow As DataRow = objGrid2DT.NewRow
                        drNewRow.Item("acmYear") = CType(.Items(inti).FindControl("LBdgAcmYear"), Label).Text
                        drNewRow.Item("acmNo") = CType(.Items(inti).FindControl("LBdgAcmNo"), Label).Text
                        drNewRow.Item("acvNo") = CType(.Items(inti).FindControl("LBdgAcvNo"), Label).Text
                        drNewRow.Item("acmNo1") = CType(.Items(inti).FindControl("LBdgAcmNo1"), Label).Text
                        drNewRow.Item("acvNo1") = CType(.Items(inti).FindControl("LBdgAcvNo1"), Label).Text
                        drNewRow.Item("acmNo2") = CType(.Items(inti).FindControl("LBdgAcmNo2"), Label).Text
                        drNewRow.Item("acvNo2") = CType(.Items(inti).FindControl("LBdgAcvNo2"), Label).Text
                        drNewRow.Item("acpPayYear") = CType(.Items(inti).FindControl("LBdgAcpPayYear"), Label).Text
                        drNewRow.Item("acpPayNo") = CType(.Items(inti).FindControl("LBdgAcpPayNo"), Label).Text
                        drNewRow.Item("acvSubNo") = CType(.Items(inti).FindControl("LBdgAcvSubNo"), Label).Text
                        drNewRow.Item("acmNoPrv") = CType(.Items(inti).FindControl("LBdgAcmNoPrv"), Label).Text
                        ' A blank label gives 0 through Val, which marks the row for numbering at
                        ' the end of this method.
                        drNewRow.Item("FK_DetailNo") = Val(CType(.Items(inti).FindControl("LBdgFK_DetailNo"), Label).Text & "")
                        ' Thousands commas are stripped first, so "1,234" is stored as 1234.
                        drNewRow.Item("acvMoney") = Val(Replace(CType(.Items(inti).FindControl("LBdgMoney"), Label).Text, ",", ""))
                        drNewRow.Item("acpPayNo1") = CType(.Items(inti).FindControl("LBdgAcpPayNo1"), Label).Text
                        drNewRow.Item("acvSubNo1") = CType(.Items(inti).FindControl("LBdgAcvSubNo1"), Label).Text
                        objGrid2DT.Rows.Add(drNewRow)

                        If ViewState("strWorkStatus") <> "edit" Then '結算時執行
                            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                                ' Outside edit, kinds "0" and "1" collect the same key as in
                                ' UpdateAddData (acmNoPrv if positive, else acmNo), but with no
                                ' batch number.
                                CollectKeyAndGroupNo(CInt(drNewRow.Item("acmYear")), CInt(IIf(Val(drNewRow.Item("acmNoPrv") & "") > 0, Val(drNewRow.Item("acmNoPrv") & ""), Val(drNewRow.Item("acmNo") & ""))), CInt(drNewRow.Item("acpPayYear")), CInt(drNewRow.Item("acpPayNo")), Nothing)
                            End If
                        End If

                    End If
                End If
            Next

        End With
        If ViewState("strWorkStatus") <> "edit" Then '結算時執行
            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' Stored in Session so the collected keys outlive this request.
                Session("objDT_KeyAndGroupNo") = objDT_KeyAndGroupNo
            End If
        End If

        ' The descending sort puts the largest detail number first, and null values sort last.
        objGrid2DT.DefaultView.Sort = "FK_DetailNo Desc"
        If objGrid2DT.DefaultView.Count > 0 Then
            intMaxOriNo = Val(objGrid2DT.DefaultView(0).Item("FK_DetailNo") & "")     '最大順序號
        Else
            intMaxOriNo = 0
        End If

        ' The filter matches rows whose FK_DetailNo is null or 0.
        objGrid2DT.DefaultView.RowFilter = "IsNull(FK_DetailNo,0)=0 "   '開始給新增數行的順序號
        ' The loop walks backward because giving a row a nonzero number drops it from the filtered
        ' view; starting at the end keeps the lower indices valid. Example: with maximum 5 and
        ' three unnumbered rows, index 2 gets 8, index 1 gets 7 and index 0 gets 6. The Sort and
        ' RowFilter remain set on objGrid2DT.DefaultView afterwards.
        For inti As Integer = objGrid2DT.DefaultView.Count - 1 To 0 Step -1
            objGrid2DT.DefaultView(inti).Item("FK_DetailNo") = intMaxOriNo + inti + 1   '以目前最大順序號在累加
        Next

    End Sub
End Class
