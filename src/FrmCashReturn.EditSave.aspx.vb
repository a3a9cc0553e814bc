' Writes an edited cash-return batch back to the database inside one SQL transaction, in two
' variants: one that applies a reviewer's pass or reject decisions and one that saves the batch
' without them. Both read the page's grid table objGrid2DT and its text boxes, and delete
' account-visa data when the SentVisaDataToAccSys setting is "1". They then update the master
' record, delete and reinsert the detail rows, and, for kinds "0" and "1", gather key and group
' numbers through CollectKeyAndGroupNo before UpdateAcpGroupNo writes them. Each commits only
' after every step succeeds and closes the connection in a Finally block.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.Cash.DAT

Partial Class FrmCashReturn
    Inherits System.Web.UI.Page

    '内部函数
#Region "内部函数"

    '執行更新
    Private Function UpdateEditData_ByPassUser() As String
        ' Saves the reviewer's pass or reject decisions in one transaction. Returns "Y" after
        ' commit and "N" after rollback.
        Dim cnnConn As SqlConnection
        ' The connection, command and transaction are created before the Try, so the Catch and
        ' Finally below only ever see fully built objects.
        cnnConn = MsDbFun.NewConn(Nothing, Nothing) '資料庫開啟
        cnnConn.Open()
        Dim cmmCmd As SqlCommand '執行更新用
        cmmCmd = cnnConn.CreateCommand
        cmmCmd.CommandType = CommandType.Text
        Dim Tran As SqlTransaction = cnnConn.BeginTransaction '更新用Transaction
        cmmCmd.Connection = cnnConn
        cmmCmd.Transaction = Tran
        Dim m_dEditMoney As Double


#Region "將資料存入資料庫"
        Try
            ' A missing setting gives Nothing & "" = "", and Val("") is 0, so the flag becomes
            ' "0"; a value such as "1.0" also becomes "1".
            Dim strSentVisaDataToAccSys As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            If strSentVisaDataToAccSys = "1" Then
                '刪除效期傳票資料
                DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, CInt(TBCsmBatchNo.ToolTip), Nothing, cnnConn, Tran)
            End If

            Dim strPassDate As String
            strPassDate = WebDateFun.StrToDate(TXTpassDate.Text, 0)
            ' When the entered pass date cannot be parsed, today's date is used instead.
            If strPassDate Is Nothing Then
                strPassDate = Date.Today.Date
            End If
            '更新主檔並順便取得資料

            Dim m_dPayMoneyOK As Double = 0
            Dim m_iCheckedCount As Integer = 0  '被勾選筆數
            ' Adds up acvMoney over rows flagged "1" after removing thousands commas, so "1,200"
            ' counts as 1200; only the mod flag "5" branch uses this total.
            For i As Integer = 0 To objGrid2DT.Rows.Count - 1
                If objGrid2DT.Rows(i).Item("CheckedFlag") & "" = "1" Then
                    m_dPayMoneyOK += Val(Replace(objGrid2DT.Rows(i).Item("acvMoney") & "", ",", ""))
                    m_iCheckedCount = m_iCheckedCount + 1
                End If
            Next

            Dim lbPayMoney As Label
            Dim cbMCheckBox As HtmlControls.HtmlInputCheckBox
            Dim dMoney As Double

            ' A second total is read from the rendered grid's labels for rows whose pass checkbox
            ' is ticked; only the mod flag "2" branch uses it.
            For j As Integer = 0 To DataGrid2.Items.Count - 1
                lbPayMoney = DataGrid2.Items(j).FindControl("LBdgMoney")     '借方
                cbMCheckBox = DataGrid2.Items(j).FindControl("CBdgPassFlag")  'CheckBox
                If cbMCheckBox.Checked Then
                    dMoney = Val(Replace(lbPayMoney.Text, ",", ""))
                    m_dEditMoney = m_dEditMoney + dMoney
                End If
            Next

            ' Any mod flag other than "5" or "2" leaves the master record untouched, but the
            ' detail rows below are still rewritten.
            Select Case strModFlag
                Case "5"
                    BaseCash.EditCashMain1Data( _
                      intDefYear, TBCsmBatchNo.ToolTip, _
                        strCsmKind, _
                        TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text, _
                        objGrid2DT.Rows.Count, m_dPayMoneyOK, _
                        Nothing, Nothing, Nothing, Nothing, Nothing, False, _
                        strLoginUserName, Nothing, _
                        Nothing, Nothing, Nothing, Nothing, Nothing, _
                        Tran, cnnConn, "1", strPassDate, Now(), strDefUserName, "4")

                Case "2"  '2:複審
                    Dim m_ckFlag As String
                    ' With no rows flagged in objGrid2DT the review flag is passed as "",
                    ' otherwise as "1"; this count comes from the table, not from the grid
                    ' checkboxes.
                    m_ckFlag = IIf(m_iCheckedCount = 0, "", "1")

                    BaseCash.EditCashMain1Data( _
                       intDefYear, TBCsmBatchNo.ToolTip, _
                         strCsmKind, _
                         TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text, _
                         objGrid2DT.Rows.Count, m_dEditMoney, _
                         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                         strLoginUserName, Nothing, _
                         m_ckFlag, strPassDate, Now(), strDefUserName, _
                         Nothing, Tran, cnnConn, _
                          Nothing, Nothing, Nothing, Nothing, strModFlag)

                Case Else

            End Select

            ' The batch's detail rows are deleted first so that the loop below can reinsert every
            ' row of objGrid2DT without duplicates.
            BaseCash.DeleteCashDtl1Data( _
            intDefYear, TBCsmBatchNo.ToolTip, _
            0, 0, 0, -1, -1, -1, -1, _
            0, 0, 0, Nothing, Tran, cnnConn)

            For i As Integer = 0 To objGrid2DT.Rows.Count - 1

                ' A row whose csmPassFlag reads as True is saved with both pass flags "1" and an
                ' empty reject cause; any other row is saved with "0" and keeps its
                ' csmRejectCause.
                BaseCash.InsertCashDtl1Data( _
                intDefYear, TBCsmBatchNo.ToolTip, _
                Val(objGrid2DT.Rows(i).Item("acmYear") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & ""), Val(objGrid2DT.Rows(i).Item("acvNo") & ""), Val(objGrid2DT.Rows(i).Item("acmNo1") & ""), Val(objGrid2DT.Rows(i).Item("acvNo1") & ""), Val(objGrid2DT.Rows(i).Item("acmNo2") & ""), Val(objGrid2DT.Rows(i).Item("acvNo2") & ""), Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""), Val(objGrid2DT.Rows(i).Item("acvSubNo") & ""), Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""), Val(objGrid2DT.Rows(i).Item("FK_DetailNo") & ""), _
                Nothing, Tran, cnnConn, _
                 IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "1", "0"), Nothing, IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "", objGrid2DT.Rows(i).Item("csmRejectCause") & ""), _
                   Nothing, IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "1", "0"), Nothing, Val(objGrid2DT.Rows(i).Item("acpPayNo1") & ""), 0)

                '蒐集Key值與groupno
                If strCsmKind = "0" OrElse strCsmKind = "1" Then
                    ' The previous account number is used when it is above zero, otherwise the
                    ' current one; for example acmNoPrv 0 and acmNo 15 gives 15. Passed rows carry
                    ' the batch number and rejected rows carry Nothing.
                    CollectKeyAndGroupNo(Val(objGrid2DT.Rows(i).Item("acmYear") & ""), IIf(Val(objGrid2DT.Rows(i).Item("acmNoPrv") & "") > 0, Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & "")), Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""), IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = False, Nothing, TBCsmBatchNo.Text))
                    '收集結束
                End If
            Next

            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' If writing the collected group numbers does not return "Y", everything in this
                ' transaction is undone and "N" is returned.
                If UpdateAcpGroupNo(cnnConn, Tran, Nothing) <> "Y" Then
                    Tran.Rollback() : Return "N"
                End If
            End If

            '更新並簽核通過金額檔
            DiffUpdate.UpdateCashMainPassDT( _
               intDefYear, TBCsmBatchNo.ToolTip, _
            "1", _
            cmmCmd, cnnConn, Tran)

            '清除被傳票複審退辦的支票號碼並取消轉帳
            If strSentVisaDataToAccSys = "1" Then
                ' Account numbers are cleared only when visa data is sent to the accounting system
                ' and the accounting pass box is ticked.
                If CBAccPassFlag.Checked Then
                    Dim intAccNo As Integer = 0
                    ' intAccNo starts at 0 and is handed, after ChkAccExchNo, to
                    ' ClearVisaNoNotThisCsmNo.
                    DB.ActToOldAcc.BIZ.PayVisaToAccData.ChkAccExchNo(intDefYear, 0, 0, 0, 0, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, Nothing, "0", cmmCmd, cnnConn, Tran, intAccNo)
                    ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, intAccNo, cmmCmd, cnnConn, Tran)
                End If
            End If

            ' The commit comes last, so a failure in any step above leaves the database unchanged.
            Tran.Commit()
            Return "Y"
#End Region

        Catch sqlE As Exception
            ' Every exception type lands here: the message is shown to the user before the
            ' rollback.
            WebMsgFun.Show(sqlE.Message)
            Tran.Rollback() '交易取消
            Return "N"
        Finally
            ' This also runs after each Return inside the Try, so the connection is closed on
            ' success and on failure.
            cmmCmd.Dispose()
            cnnConn.Close()         '關閉資料庫
            cnnConn.Dispose()
        End Try

    End Function

    '執行更新
    Private Function UpdateEditData() As String
        ' Saves the batch without review decisions. Returns "Y" after commit, "N" after rollback.
        Dim cnnConn As SqlConnection
        cnnConn = MsDbFun.NewConn(Nothing, Nothing) '資料庫開啟
        cnnConn.Open()
        Dim cmmCmd As SqlCommand '執行更新用
        cmmCmd = cnnConn.CreateCommand
        cmmCmd.CommandType = CommandType.Text
        Dim Tran As SqlTransaction = cnnConn.BeginTransaction '更新用Transaction
        cmmCmd.Connection = cnnConn
        cmmCmd.Transaction = Tran


#Region "將資料存入資料庫"
        Try
            ' The same setting check as in the review variant, where a missing value acts as "0".
            Dim strSentVisaDataToAccSys As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            If strSentVisaDataToAccSys = "1" Then
                '刪除效期傳票資料
                DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, CInt(TBCsmBatchNo.ToolTip), cmmCmd, cnnConn, Tran)
            End If

            Dim strPassDate As String
            ' The pass date is always today, and the master total comes from TBCsmMoney with its
            ' commas removed.
            strPassDate = Date.Today.Date
            '更新主檔並順便取得資料

            BaseCash.EditCashMain1Data( _
                  intDefYear, TBCsmBatchNo.ToolTip, _
                    strCsmKind, _
                    TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text, _
                    objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")), _
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                    strLoginUserName, Nothing, _
                    Nothing, Nothing, Nothing, Nothing, _
                    cmmCmd, Tran, cnnConn, _
                        Nothing, Nothing, Nothing, Nothing, "4")

            ' The old detail rows are removed before they are reinserted from objGrid2DT.
            BaseCash.DeleteCashDtl1Data( _
            intDefYear, TBCsmBatchNo.ToolTip, _
            0, 0, 0, -1, -1, -1, -1, 0, 0, 0, cmmCmd, Tran, cnnConn)

            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' The group numbers collected in the session are written back first (the whole table
                ' once for each of its rows), only where a payment still holds this batch number.
                objDT_KeyAndGroupNo = CType(Session("objDT_KeyAndGroupNo"), DataTable)
                ' If the session holds no table, objDT_KeyAndGroupNo is Nothing, Rows throws, and
                ' the Catch rolls everything back.
                For j As Integer = 0 To objDT_KeyAndGroupNo.Rows.Count - 1
                    UpdateAcpGroupNo(cnnConn, Tran, TBCsmBatchNo.Text)
                Next
            End If
            '清除變動集合
            objDT_KeyAndGroupNo.Rows.Clear()


            ' Each grid row is inserted with its review fields left as Nothing and with acvSubNo1
            ' added.
            For i As Integer = 0 To objGrid2DT.Rows.Count - 1

                BaseCash.InsertCashDtl1Data( _
                 intDefYear, TBCsmBatchNo.ToolTip, _
                 Val(objGrid2DT.Rows(i).Item("acmYear") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & ""), Val(objGrid2DT.Rows(i).Item("acvNo") & ""), Val(objGrid2DT.Rows(i).Item("acmNo1") & ""), Val(objGrid2DT.Rows(i).Item("acvNo1") & ""), Val(objGrid2DT.Rows(i).Item("acmNo2") & ""), Val(objGrid2DT.Rows(i).Item("acvNo2") & ""), Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""), Val(objGrid2DT.Rows(i).Item("acvSubNo") & ""), Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""), Val(objGrid2DT.Rows(i).Item("FK_DetailNo") & ""), _
                 Nothing, Tran, cnnConn, _
                 Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                  Val(objGrid2DT.Rows(i).Item("acpPayNo1") & ""), Val(objGrid2DT.Rows(i).Item("acvSubNo1") & ""))

                    '蒐集Key值與groupno
                    If strCsmKind = "0" OrElse strCsmKind = "1" Then
                        ' Unlike the review variant, every row here records the batch number as
                        ' its group number.
                        CollectKeyAndGroupNo(Val(objGrid2DT.Rows(i).Item("acmYear") & ""), IIf(Val(objGrid2DT.Rows(i).Item("acmNoPrv") & "") > 0, Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & "")), Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""), TBCsmBatchNo.Text)
                        '收集結束
                    End If
            Next


            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' A result other than "Y" from this second group-number write undoes the whole
                ' save.
                If UpdateAcpGroupNo(cnnConn, Tran, Nothing) <> "Y" Then
                    Tran.Rollback() : Return "N"
                End If
            End If

            '更新並簽核通過金額檔
            DiffUpdate.UpdateCashCntMoneyDT( _
              intDefYear, TBCsmBatchNo.ToolTip, _
            "1", _
            cmmCmd, cnnConn, Tran)

            ' The commit happens only after the detail rows and the amount table have been
            ' written.
            Tran.Commit()

            Return "Y"
#End Region

        Catch sqlE As Exception
            ' The error text is shown first, then the transaction is undone and "N" is returned.
            WebMsgFun.Show(sqlE.Message)
            Tran.Rollback() '交易取消
            Return "N"
        Finally
            ' The command and the connection are released whichever way the Try ended.
            cmmCmd.Dispose()
            cnnConn.Close()         '關閉資料庫
            cnnConn.Dispose()
        End Try
    End Function

#End Region

End Class
