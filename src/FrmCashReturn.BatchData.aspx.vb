' Loads, shows and deletes one cash return batch for the page. MoveToCurrentData queries grid rows
' through LoadGrid1Data, pages DataGrid1 to the chosen record and hands that row to
' ShowGridSelectData. ShowGridSelectData fills the form and stores the record's csmNo in
' TBCsmBatchNo.ToolTip. UpdateDeleteData later reads that ToolTip as the key for deleting the
' batch's main, detail, voucher and order-number data in one transaction, so a record must be
' shown before it can be deleted. CheckAllInputData checks the date boxes and rebuilds the count
' and total from objGrid2DT.
Imports ToolsFun
Imports DB.Cash.DAT
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    Protected WithEvents LBFK_VisaNo As System.Web.UI.WebControls.Label

    Protected WithEvents TXTpassDate As System.Web.UI.WebControls.TextBox

    Protected WithEvents CBAccUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBCsmYear As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmCnt As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmSDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmEDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmBatchNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddl_SortList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_cashRoster As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Year that grid rows must match in MoveToCurrentData and that scopes every delete in
    ''' UpdateDeleteData.
    ''' </summary>
    Dim intDefYear As Integer
    ''' <summary>
    ''' Mode read by ShowGridSelectData: "2" and "5" each unlock one of the two pass checkboxes, and
    ''' any other value locks both.
    ''' </summary>
    Public strModFlag As String
    Dim strDefUserName As String
    ''' <summary>
    ''' Cash kind rows that UpdateDeleteData searches by roster, kind, user and sort code to find
    ''' the csCode whose order numbers are cleared.
    ''' </summary>
    Dim objCashKindDT As DataTable

#Region "個別撥還資料維護"
    ''' <summary>
    ''' A parCsmNo above zero or a non-empty parCsmBatchNo picks the record to select. With neither,
    ''' the data is loaded but DataGrid1 is not rebound.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmBatchNo As String = Nothing, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        Dim i As Integer
        Dim dt As DataTable
        Dim intMTH As Integer

        If parCsmBatchNo <> Nothing Then
            ' Single quotes are doubled so the batch number stays inside its SQL literal. This
            ' filter only narrows the first query.
            parWhereTxt = " AND csmBatchNo='" & parCsmBatchNo.Replace("'", "''") & "' "
        End If

        dt = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, 0, Nothing, Nothing, parWhereTxt, parOrderTxt, Nothing, Nothing, Nothing, parCsCode)
        '20130102 增加自動依第1筆的月份資料顯示的功能[B0584-01123]
        If dt.Rows.Count > 0 Then
            parWhereTxt = ""
            ' The first row's MTH sets the month list. The query is then rerun with the batch
            ' filter cleared and that month as filter, so the grid lists the whole month of the
            ' found batch.
            intMTH = Val(dt.Rows(0)("MTH") & "")
            If intMTH > 0 Then
                DDLSortMonth.SelectedValue = intMTH
            End If
            dt = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, 0, Nothing, Nothing, parWhereTxt, parOrderTxt, Nothing, DDLSortMonth.SelectedValue, Nothing, parCsCode)
        End If
        With dt
            If .Rows.Count > 0 Then
                If parCsmNo > 0 Then    '決定現正顯示的資料於datagrid上的頁碼及備便上選取哪筆資料
                    For i = 0 To dt.Rows.Count - 1
                        If .Rows(i)("csmYear") = intDefYear And .Rows(i)("csmNo") = parCsmNo Then
                            With DataGrid1
                                .DataSource = dt
                                ' The row index is split into page and position. For example, with
                                ' PageSize 10, row 23 lands on page 2 as selected index 3.
                                .SelectedIndex = i Mod .PageSize
                                .CurrentPageIndex = i \ .PageSize
                                .DataBind()
                            End With
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            ' Reached only when the last row is checked without a match.
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next
                ElseIf parCsmBatchNo <> Nothing Then    '決定現正顯示的資料於datagrid上的頁碼及備便上選取哪筆資料
                    For i = 0 To dt.Rows.Count - 1
                        If .Rows(i)("csmYear") = intDefYear And .Rows(i)("csmBatchNo") = parCsmBatchNo Then
                            With DataGrid1
                                .DataSource = dt
                                .SelectedIndex = i Mod .PageSize
                                .CurrentPageIndex = i \ .PageSize
                                .DataBind()
                            End With
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next
                End If
            End If
        End With
        dt.Dispose()
        dt = Nothing
    End Sub

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        Dim strPassDate As String
        TBCsmYear.Text = parRow("csmYear") & ""
        TBCsmBatchNo.Text = parRow("csmBatchNo") & ""
        ' The record number is kept in the ToolTip because UpdateDeleteData uses it as the delete
        ' key.
        TBCsmBatchNo.ToolTip = parRow("csmNo") & ""
        TBCsmCnt.Text = Val(parRow("csmCnt") & "")
        ' Shown rounded with thousands separators, e.g. 1234567.6 becomes 1,234,568.
        TBCsmMoney.Text = Format(Val(parRow("csmMoney") & ""), "#,0")
        TBCsmSDate.Text = BaseBiz.WDateToCDate(parRow("csmSDate") & "")
        TBCsmEDate.Text = BaseBiz.WDateToCDate(parRow("csmEDate") & "")
        TBMemo.Text = parRow("csmMemo") & ""
        '業管分類 
        Try
            ' SelectedValue throws when the value is not in the list, so an unknown code clears
            ' the selection instead of failing the page.
            ddl_SortList.SelectedValue = parRow("csCode") & ""
        Catch ex As Exception
            ddl_SortList.SelectedIndex = -1
        End Try
        '顯示戶別
        BindDDLRosterData()
        ' The roster list is rebound just before this, so the row's crCode is matched against
        ' fresh items.
        Try
            ddl_cashRoster.SelectedValue = parRow("crCode") & ""
        Catch ex As Exception
            ddl_cashRoster.SelectedIndex = -1
        End Try
        If parRow("csmPassFlag") & "" = "1" Then
            CBAccPassFlag.Checked = True
            CBAccPassFlag.ToolTip = parRow("csmPassUser") & "｜" & parRow("csmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
        End If
        If parRow("csmUnitPassFlag") & "" = "1" Then
            CBAccUnitPassFlag.Checked = True
            CBAccUnitPassFlag.ToolTip = parRow("csmUnitPassUser") & "｜" & parRow("csmUnitPassDate") & ""
        Else
            CBAccUnitPassFlag.Checked = False
            CBAccUnitPassFlag.ToolTip = ""
        End If
        ' The unit review checkbox is hidden only when the row's UnitPassFlag is "0".
        CBAccUnitPassFlag.Visible = IIf(parRow("UnitPassFlag") & "" = "0", False, True)

        strPassDate = parRow("csmPassDate") & ""
        Try
            ' The western year becomes the ROC year, e.g. 2024/05/06 becomes 113/05/06. A value
            ' with fewer than three slash parts, blank included, throws and is shown unchanged.
            TXTpassDate.Text = (Val(strPassDate.Split("/")(0)) - 1911) & "/" & strPassDate.Split("/")(1) & "/" & strPassDate.Split("/")(2)
        Catch ex As Exception
            TXTpassDate.Text = parRow("csmPassDate") & ""
        End Try

        Select Case strModFlag
            Case "2"  '警示中不可變更
                If strAutoPass = "1" Then
                    CBAccPassFlag.Enabled = True : CBAccPassFlag.AutoPostBack = True
                    CBAccUnitPassFlag.Enabled = False : CBAccUnitPassFlag.AutoPostBack = False
                Else
                    ' Without auto pass, final pass stays locked while a required unit review is
                    ' still unchecked.
                    If parRow("UnitPassFlag") & "" = "1" AndAlso CBAccUnitPassFlag.Checked = False Then
                        CBAccPassFlag.Enabled = False : CBAccPassFlag.AutoPostBack = False
                        CBAccUnitPassFlag.Enabled = False
                    Else
                        CBAccPassFlag.Enabled = True : CBAccPassFlag.AutoPostBack = True
                        CBAccUnitPassFlag.Enabled = False
                    End If
                End If
            Case "5"  '逾期才需動態層級單位審核
                ' Once final pass is set, both boxes lock. Otherwise only unit review can be
                ' ticked.
                If CBAccPassFlag.Checked = True Then
                    CBAccUnitPassFlag.Enabled = False : CBAccUnitPassFlag.AutoPostBack = False
                    CBAccPassFlag.Enabled = False
                Else
                    CBAccUnitPassFlag.Enabled = True : CBAccUnitPassFlag.AutoPostBack = True
                    CBAccPassFlag.Enabled = False
                End If
            Case Else '五鄉鎮區，可自行審核但不含動態審核權限
                CBAccPassFlag.Enabled = False : CBAccUnitPassFlag.Enabled = False
        End Select
    End Sub

    '檢查欄位資料是否正確。
    Private Function CheckAllInputData()
        Dim strRtn As String
        Dim blnLock As Boolean = False
        Dim i As Integer
        Dim ValCsmMoney As Double

        '檢查撥還開始及結束日期之中文日期是否正確
        If Trim(TBCsmSDate.Text) <> "" Then
            If WebDateFun.StrToDate(TBCsmSDate.Text, 0) Is Nothing Then
                ' Messages are joined with line breaks, and "OK" is returned only when none were
                ' added.
                If strRtn <> "" Then strRtn += vbCrLf
                strRtn += "撥還開始日期格式錯誤。"
            End If
        Else
            If strRtn <> "" Then strRtn += vbCrLf
            strRtn += "撥還開始日期不得為空白。"
        End If
        If Trim(TBCsmEDate.Text) <> "" Then
            If WebDateFun.StrToDate(TBCsmEDate.Text, 0) Is Nothing Then
                If strRtn <> "" Then strRtn += vbCrLf
                strRtn += "撥還結束日期格式錯誤。"
            End If
        Else
            If strRtn <> "" Then strRtn += vbCrLf
            strRtn += "撥還結束日期不得為空白。"
        End If

        ValCsmMoney = 0
        ' Count and total are rebuilt from the detail rows, e.g. acvMoney values 100 and 250 give
        ' 2 and 350. Blank amounts count as 0.
        For i = 0 To objGrid2DT.Rows.Count - 1
            ValCsmMoney += Val(objGrid2DT.Rows(i).Item("acvMoney") & "")
        Next
        TBCsmMoney.Text = CStr(ValCsmMoney)
        TBCsmCnt.Text = CStr(objGrid2DT.Rows.Count)

        If strRtn = "" Then strRtn = "OK"
        Return strRtn
    End Function

    Private Function UpdateDeleteData() As String
        Dim strRtn As String
        Dim i As Integer
        Dim myConn As SqlClient.SqlConnection = MsDbFun.NewConn
        myConn.Open()
        Dim myCmd As SqlClient.SqlCommand = myConn.CreateCommand()
        myCmd.CommandType = CommandType.Text
        ' Every delete below receives this command and transaction, so they commit together only
        ' at the end. On an exception nothing is committed, and closing the connection discards
        ' the pending work.
        Dim myTrans As SqlClient.SqlTransaction = myConn.BeginTransaction
        '將 SqlTransaction 物件指派給 SqlCommand 物件的 Transaction 屬性。
        myCmd.Connection = myConn
        myCmd.Transaction = myTrans
        Try
            '新增寫入會計縣市建銷傳票 20140520
            Dim strSentVisaFlag As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")
            If strSentVisaFlag = "1" Then
                '清除會計縣市建銷傳票資料
                PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, myCmd, myConn, myTrans)
            End If

            '清除主檔
            BaseCash.DeleteCashMain1Data(intDefYear, TBCsmBatchNo.ToolTip, Nothing, Nothing, Nothing, 0, 0, Nothing, Nothing, 0, False, Nothing, False, Nothing, Nothing, myCmd, myTrans, Nothing)
            '清除明細檔
            BaseCash.DeleteCashDtl1Data(intDefYear, TBCsmBatchNo.ToolTip, 0, 0, 0, -1, -1, -1, -1, 0, 0, 0, myCmd, myTrans, Nothing)

            ' The visa number label is parsed with Val, so blank text is passed as 0.
            ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, Val(LBFK_VisaNo.Text), myCmd, myConn, myTrans)

            '協助刪除傳票順序號功能-----------------------
            Dim datarows() As DataRow, strCsCode As String
            ' Only the first matching kind row is used. With no match, an empty csCode is passed
            ' on.
            datarows = objCashKindDT.Select("crCode='" & Me.ddl_cashRoster.SelectedValue & "' AND cskKind='" & strCsmKind & "' AND cskUser='" & strDefUserName & "' AND csCode='" & Me.ddl_SortList.SelectedValue & "'")
            strCsCode = ""
            If datarows.Length > 0 Then strCsCode = datarows(0)("csCode") & ""
            CtrlSet.DeleteCashOrderNoData(strCsCode, "1", strCsmKind, intDefYear, TBCsmBatchNo.ToolTip, myConn, myTrans)

            '20051009
            '撥還確認後就無法異動 只能重新產生,=== 當重新產生時, hfp_AcpGroupNo會變動要重新update Visa2Tbl
            With objDT_KeyAndGroupNo
                For i = 0 To .Rows.Count - 1
                    ' Runs once per row of objDT_KeyAndGroupNo and passes the batch number text,
                    ' not the ToolTip key.
                    UpdateAcpGroupNo(myConn, myTrans, TBCsmBatchNo.Text)
                Next
            End With

            myTrans.Commit()
            strRtn = "Y"
        Catch ex As Exception
            ' A failure is shown to the user and reported as "N". "Y" means the commit succeeded.
            WebMsgFun.Show(ex.Message)
            strRtn = "N"
        Finally
            myCmd.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try
        Return strRtn
    End Function

#End Region

End Class
