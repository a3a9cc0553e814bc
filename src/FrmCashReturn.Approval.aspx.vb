' Approves a cash-return batch and loads its detail lines into DataGrid2. The batch is keyed by
' intDefYear and the number held in TBCsmBatchNo.ToolTip. AccPassProcess and AccUnitPassProcess
' each write a pass flag to the batch's main record and then to every detail line in DataGrid2.
' Each method first asks a helper whether it owns the command, connection and transaction. If it
' does, it commits, rolls back and disposes them itself; if not, it rethrows errors to the caller.
' LoadGrid2Data1 binds the batch's lines and adds their keys to objGrid2DT, and the event handlers
' reload the batch list or open a selected batch for detail approval.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSqlTool

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region "Tool Function"
#Region "Save Data Function"
    ''' <summary>
    ''' Runs the accounting pass in a fixed order. It clears accounting-system voucher data, copies
    ''' detail numbers into actPayVisa, sets the main record's flags, updates each grid line and
    ''' totals its amount, and writes the total to the main record. It then re-links voucher numbers
    ''' and finally tags the linked actPay rows with the batch number. It returns "Y" after a
    ''' successful commit and "N" after a failure it reported itself.
    ''' </summary>
    Private Function AccPassProcess()
        Dim objSqlCm As SqlCommand
        Dim objSqlCn As SqlConnection
        Dim objSqlTrans As SqlTransaction
        Dim boolCmtByAcc As Boolean

        ' True means this method owns the three objects it was handed and must commit or roll back
        ' and dispose them; False sends every error back to the caller instead.
        boolCmtByAcc = MyDBTools.DBSqlTool.CheckConnection(objSqlCm, objSqlTrans, objSqlCn)
        Try
            ' When the typed date does not convert, today's date is used. With Option Strict Off
            ' it is stored as a string.
            Dim strAccPassDate As String = ToolsFun.WebDateFun.StrToDate(TXTpassDate.Text)
            If strAccPassDate Is Nothing Then
                strAccPassDate = Date.Today.Date
            End If

            Dim strNewAccVisaData As String = ""
            ' Appending "" turns a missing setting into an empty string, which Val reads as 0, so
            ' the flag becomes "0". A setting of "1" or "1.0" gives Val 1 and the string "1", and
            ' only that value turns on the accounting-system steps.
            Dim strUseAccSysAccVisaNo As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            If strUseAccSysAccVisaNo = "1" Then
                ' Uses the same command, connection and transaction as every later step in this
                ' method.
                DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, objSqlCm, objSqlCn, objSqlTrans) '異動前先刪除會計系統最後審核日期和憑證函數
            End If
            ' Must run before the flags change, because it matches actPayVisa rows against this
            ' batch's cashDtl1 lines.
            SaveDetailNoInPayVisa(intDefYear, TBCsmBatchNo.ToolTip, objSqlCm, objSqlTrans, objSqlCn)
            ' IIf turns each checkbox into "1" or "0". strNewAccVisaData is always empty at this
            ' point.
            DB.Cash.DAT.BaseFun.UpdateAccPassFlag(intDefYear, TBCsmBatchNo.ToolTip, IIf(CBAccPassFlag.Checked = True, "1", "0"), strAccPassDate, strDefUserName, strNewAccVisaData, objSqlCn, objSqlCm, objSqlTrans, strAutoPass, IIf(CBAccUnitPassFlag.Checked = True, "1", "0"))
            ' Running total of the Money column over every grid line; it is written to the main
            ' record after the loop.
            Dim dblCsmAmt As Double = 0
            With DataGrid2
                ' Each line's hidden labels carry its twelve-part key. A blank or non-numeric
                ' label cannot convert to Integer and throws, which lands in the general Catch.
                For i As Int32 = 0 To .Items.Count - 1
                    Dim intAcmYear As Integer = CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text
                    Dim intAcmNo As Integer = CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text
                    Dim intAcvNo As Integer = CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text
                    Dim intAcmNo1 As Integer = CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text
                    Dim intAcvNo1 As Integer = CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text
                    Dim intAcmNo2 As Integer = CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text
                    Dim intAcvNo2 As Integer = CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text
                    Dim intAcpPayYear As Integer = CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text
                    Dim intAcpPayNo As Integer = CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text
                    Dim intAcvSubNO As Integer = CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text
                    Dim intAcpPayNo1 As Integer = CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text
                    Dim intAcvSubNo1 As Integer = CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text
                    Dim strAccVisaNo As String
                    Dim strAccPassFlag As String
                    ' The voucher number is blank in both cases.
                    If CBAccPassFlag.Checked = False Then
                        strAccPassFlag = "0"
                        strAccVisaNo = ""
                    Else
                        strAccPassFlag = "1"
                        strAccVisaNo = ""
                    End If
                    ' Commas are stripped because Val stops at the first one: "1,250" becomes
                    ' "1250", which is 1250, whereas Val("1,250") would give 1.
                    dblCsmAmt = dblCsmAmt + Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))
                    ' The pass flag goes in the first and third slots with "0" in the second and
                    ' fourth, and the voucher number goes before the Nothing argument.
                    ' AccUnitPassProcess uses the opposite slots.
                    DB.Cash.DAT.Cash1.GetUpdateData(strAccPassFlag, "0", strAccPassFlag, "0", intDefYear, TBCsmBatchNo.ToolTip, intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNO, strAccVisaNo, Nothing, objSqlCm, objSqlCn, objSqlTrans, strModFlag, strAutoPass, "1", intAcpPayNo1, intAcvSubNo1)
                Next
            End With
            '計算小計並塞值至主檔來處理相關欄位
            DB.Cash.DAT.DiffUpdate.UpdateCashMainDT(intDefYear, TBCsmBatchNo.ToolTip, "1", objSqlCm, objSqlCn, objSqlTrans, dblCsmAmt)
            ' Only when the accounting-system setting is "1" and the pass box is checked. intAccNo
            ' starts at 0 and is handed to ChkAccExchNo, and its value after that call selects
            ' which voucher's links to trim.
            If strUseAccSysAccVisaNo = "1" Then
                Dim intAccNo As Integer
                If CBAccPassFlag.Checked = True Then
                    intAccNo = 0
                    DB.ActToOldAcc.BIZ.PayVisaToAccData.ChkAccExchNo(intDefYear, 0, 0, 0, 0, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, Nothing, "0", objSqlCm, objSqlCn, objSqlTrans, intAccNo)
                    ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, intAccNo, objSqlCm, objSqlCn, objSqlTrans)
                End If
            End If
            ' Sets acpGroupNo on the actPay rows linked to this batch's detail lines. The
            ' ISNULL(NULLIF()) match uses acmNoPrv when it is non-zero: acmNoPrv 37 matches acmNo
            ' 37, while acmNoPrv 0 or NULL falls back to D1.acmNo.
            Dim strUpdBatchNoSql As New System.Text.StringBuilder
            With strUpdBatchNoSql
                .Append("UPDATE actPay " & vbCrLf)
                .Append("SET" & vbCrLf)
                .Append("acpGroupNo=@parCsmBatchNo" & vbCrLf)
                .Append("FROM cashDtl1 D1 JOIN cashMain1 M1" & vbCrLf)
                .Append("ON M1.csmYear=d1.csmYear AND M1.csmNo=D1.csmNo" & vbCrLf)
                .Append("                WHERE (M1.csmYear =@parCsmYear And M1.csmNo =@parCsmNo)" & vbCrLf)
                .Append("AND actPay.acmYear=D1.acmYear " & vbCrLf)
                .Append("AND actPay.acmNo=ISNULL(NULLIF(D1.acmNoPrv,0), D1.acmNo)" & vbCrLf)
                .Append("AND actPay.acpPayYear=D1.acpPayYear" & vbCrLf)
                .Append("AND actPay.acpPayNo=D1.acpPayNo" & vbCrLf)
            End With
            Dim objUpdPayParList As New MyDBTools.DBBaseTool.ParameterCollection
            With objUpdPayParList
                .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", intDefYear, SqlDbType.SmallInt))
                ' ToolTip supplies the numeric batch key, while the grouping value below comes
                ' from the box's displayed Text.
                .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", TBCsmBatchNo.ToolTip, SqlDbType.Int))
                ' Checked writes the batch text into acpGroupNo; unchecked writes an empty string,
                ' which removes the grouping.
                If CBAccPassFlag.Checked = True Then
                    .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmBatchNo", TBCsmBatchNo.Text, SqlDbType.VarChar))
                Else
                    .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmBatchNo", "", SqlDbType.VarChar))
                End If
            End With
            MyDBTools.DBSQLTool.GetDBExec(strUpdBatchNoSql.ToString, objUpdPayParList, objSqlCn, objSqlTrans)

            ' The date box is cleared only after all steps have run and any owned transaction has
            ' committed.
            If boolCmtByAcc = True Then objSqlTrans.Commit()
            TXTpassDate.Text = ""
            Return "Y"
        Catch ex As SqlClient.SqlException
            If boolCmtByAcc = True Then
                objSqlTrans.Rollback()
                If ex.Number = "208" Then
                    ToolsFun.WebMsgFun.Show("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    ToolsFun.WebMsgFun.Show(ex.Message)
                End If
            Else
                If ex.Number = "208" Then
                    Throw New Exception("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    Throw ex
                End If
            End If
            ' Reached only when this method owns the transaction, because the other branch always
            ' throws.
            Return "N"
        Catch ex As Exception
            If boolCmtByAcc = True Then
                objSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' Disposal happens only for objects this method owns; a caller's transaction is left
            ' open for the caller.
            If boolCmtByAcc = True Then
                objSqlTrans.Dispose()
                objSqlCm.Dispose()
                objSqlCn.Close()
                objSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unit-level pass. The date is always today, and there are no accounting-system steps, no
    ''' total and no actPay grouping. Checking the unit box sets both the unit flag and the pass
    ''' flag to "1" on every line, and unchecking sets both to "0". Ownership of the transaction
    ''' follows the same rule as AccPassProcess but is decided by ChecMSDbCon on the parameters.
    ''' </summary>
    Private Function AccUnitPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim boolCmtByAcc As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)
        Try
            Dim strAccPassDate As String = Date.Today.Date
            Dim strNewAccVisaData As String = ""
            DB.Cash.DAT.BaseFun.UpdateAccUnitPassFlag(intDefYear, TBCsmBatchNo.ToolTip, IIf(CBAccUnitPassFlag.Checked = True, "1", "0"), strAccPassDate, strDefUserName, strNewAccVisaData, parSqlCn, parSqlCm, parSqlTrans)
            With DataGrid2
                For i As Int32 = 0 To .Items.Count - 1
                    Dim intAcmYear As Integer = CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text
                    Dim intAcmNo As Integer = CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text
                    Dim intAcvNo As Integer = CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text
                    Dim intAcmNo1 As Integer = CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text
                    Dim intAcvNo1 As Integer = CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text
                    Dim intAcmNo2 As Integer = CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text
                    Dim intAcvNo2 As Integer = CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text
                    Dim intAcpPayYear As Integer = CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text
                    Dim intAcpPayNo As Integer = CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text
                    Dim intAcvSubNO As Integer = CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text
                    Dim intAcpPayNo1 As Integer = CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text
                    Dim intAcvSubNo1 As Integer = CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text
                    Dim strAccVisaNo As String
                    Dim strAccPassFlag As String
                    Dim strAccUnitPassFlag As String
                    If CBAccUnitPassFlag.Checked = False Then
                        strAccUnitPassFlag = "0"
                        strAccPassFlag = "0"
                        strAccVisaNo = ""
                    Else
                        strAccUnitPassFlag = "1"
                        strAccPassFlag = "1"
                        strAccVisaNo = ""
                    End If

                    ' The unit flag and pass flag go in the second and fourth slots with "0" in
                    ' the first and third, and the voucher number follows the Nothing argument.
                    DB.Cash.DAT.Cash1.GetUpdateData("0", strAccUnitPassFlag, "0", strAccPassFlag, intDefYear, TBCsmBatchNo.ToolTip, intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNO, Nothing, strAccVisaNo, parSqlCm, parSqlCn, parSqlTrans, strModFlag, strAutoPass, "1", intAcpPayNo1, intAcvSubNo1)
                Next
            End With
            If boolCmtByAcc = True Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As SqlClient.SqlException
            If boolCmtByAcc = True Then
                parSqlTrans.Rollback()
                If ex.Number = "208" Then
                    ToolsFun.WebMsgFun.Show("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    ToolsFun.WebMsgFun.Show(ex.Message)
                End If
            Else
                If ex.Number = "208" Then
                    Throw New Exception("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    Throw ex
                End If
            End If
            Return "N"
        Catch ex As Exception
            If boolCmtByAcc = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If boolCmtByAcc = True Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes accounting-system voucher data for this batch, scoped by year and batch key with
    ''' zeros in the other key positions, inside whatever transaction is passed.
    ''' </summary>
    Private Sub DelVisaInAcc(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, parSqlCm, parSqlCn, parSqlTrans)
    End Sub
    ''' <summary>
    ''' Same exchange-number call as in AccPassProcess but with "1" as the mode. The number it
    ''' produces is not used afterwards.
    ''' </summary>
    Private Sub SaveVisaInAcc(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim intAccNo As Integer = 0
        DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, 0, 0, 0, 0, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, Nothing, "1", parSqlCm, parSqlCn, parSqlTrans, intAccNo)
    End Sub
    ''' <summary>
    ''' Copies each detail line's csmOrderFlag into FK_DetailNo of the actPayVisa row with the same
    ''' ten key columns, for one batch. parSqlCm must be a live command, because a Nothing value
    ''' makes setting CommandText throw.
    ''' </summary>
    Private Sub SaveDetailNoInPayVisa(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing)
        Dim strSqlStat As String = " Update actPayVisa Set FK_DetailNo= CD1.csmOrderFlag  "
        strSqlStat = strSqlStat & " From cashDtl1 CD1 Join actPayVisa PV On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo 
               And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2 
               And PV.acpPayYear =CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo 
       Where CD1.csmYear=" & parCsmYear & " And csmNo=" & parCsmNo
        parSqlCm.CommandText = strSqlStat
        ToolsFun.MsDbFun.GetDbExec(parSqlCm, parCn, parTrans)

    End Sub

#End Region
#Region "BindData"
    ''' <summary>
    ''' strCsmKind "1" reads lines through GetCashDtlDT on cashDtl1; any other kind uses
    ''' GetCashDtl1DT. The table is bound to DataGrid2 first, then its key columns are appended to
    ''' objGrid2DT, and finally BindGrid2Data redraws from that table.
    ''' </summary>
    Private Sub LoadGrid2Data1(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1")
        Dim dt As DataTable
        Select Case strCsmKind
            Case "1"
                dt = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl1", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, "0", Nothing, Nothing, False)
            Case Else
                dt = DB.Cash.DAT.ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, "1", Nothing, Nothing, Nothing, "2", Nothing, "1", "0", Nothing, False, Nothing, False, Nothing, Nothing, Nothing, "1")
        End Select
        DataGrid2.DataSource = dt
        DataGrid2.DataBind()
        ' The filter is set after DataBind, so the grid shows every line while only OrderFlag
        ' = '1' rows are copied below (with rows already kept, only the last kept row's line).
        dt.DefaultView.RowFilter = " OrderFlag='1' "
        ' For each key already in objGrid2DT, the view is narrowed to that key and its first match
        ' gets OrderFlag "1". Writing through DefaultView changes the underlying row in dt.
        If objGrid2DT.Rows.Count > 0 Then
            For i As Integer = 0 To objGrid2DT.Rows.Count - 1 Step 1
                dt.DefaultView.RowFilter = " acmYear=" & objGrid2DT.Rows(i)("acmYear") & _
                                                    " and acmNo=" & objGrid2DT.Rows(i)("acmNo") & _
                                                    " And acvNo=" & objGrid2DT.Rows(i)("acvNo") & _
                                                    " And acmNo1=" & objGrid2DT.Rows(i)("acmNo1") & _
                                                    " And acvNo1=" & objGrid2DT.Rows(i)("acvNo1") & _
                                                    " And acmNo2=" & objGrid2DT.Rows(i)("acmNo2") & _
                                                    " And acvNo2=" & objGrid2DT.Rows(i)("acvNo2") & _
                                                    " And acpPayYear=" & objGrid2DT.Rows(i)("acpPayYear") & _
                                                    " And acpPayNo=" & objGrid2DT.Rows(i)("acpPayNo") & _
                                                    " And acvSubNo=" & objGrid2DT.Rows(i)("acvSubNo") & _
                                                    " And acpPayNo1=" & objGrid2DT.Rows(i)("acpPayNo1") & _
                                                    " And acvSubNo1=" & objGrid2DT.Rows(i)("acvSubNo1")
                If dt.DefaultView.Count > 0 Then
                    dt.DefaultView(0)("OrderFlag") = "1"
                End If
            Next
        End If
        ' Appending "" turns DBNull into an empty string, so every copied key column holds text.
        For i As Integer = 0 To dt.DefaultView.Count - 1 Step 1
            Dim dr As DataRow = objGrid2DT.NewRow
            dr("acmYear") = dt.DefaultView(i)("acmYear") & ""
            dr("acmNo") = dt.DefaultView(i)("acmNo") & ""
            dr("acvNo") = dt.DefaultView(i)("acvNo") & ""
            dr("acmNo1") = dt.DefaultView(i)("acmNo1") & ""
            dr("acvNo1") = dt.DefaultView(i)("acvNo1") & ""
            dr("acmNo2") = dt.DefaultView(i)("acmNo2") & ""
            dr("acvNo2") = dt.DefaultView(i)("acvNo2") & ""
            dr("acpPayYear") = dt.DefaultView(i)("acpPayYear") & ""
            dr("acpPayNo") = dt.DefaultView(i)("acpPayNo") & ""
            dr("acvSubNo") = dt.DefaultView(i)("acvSubNo") & ""
            dr("acpPayNo1") = dt.DefaultView(i)("acpPayNo1") & ""
            dr("acvSubNo1") = dt.DefaultView(i)("acvSubNo1") & ""
            objGrid2DT.Rows.Add(dr)
        Next
        ' Runs only after objGrid2DT has its new rows, so the second binding includes them.
        BindGrid2Data()
    End Sub

#End Region
#Region "Check Data"

    ''' <summary>
    ''' Clears FK_VisaNo and FK_DetailNo on actPayVisa rows that carry this voucher number but match
    ''' no detail line of this batch. For example, if voucher 12 is linked to lines of batches 5 and
    ''' 7, running this for batch 5 unlinks batch 7's lines. parSqlCm must be a live command.
    ''' </summary>
    Private Sub ClearVisaNoNotThisCsmNo(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parVisaNo As Integer, Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSqlStat As String = " Update actPayVisa Set FK_VisaNo=Null, FK_DetailNo= Null 
               From actPayVisa PV  Where FK_VisaNo=" & parVisaNo & "
                   And Not Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parCsmYear & " And  CD1.csmNo=" & parCsmNo & "
                                       And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                                       And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                                       And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                                       And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
                                   ) 
"
        parSqlCm.CommandText = strSqlStat
        ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Changing the department filter rebuilds the batch list and then returns to page one with no
    ''' selection, so btnDetailPass needs a fresh choice.
    ''' </summary>
    Private Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Detail approval of the selected batch. An empty list and a selection outside 0 to Count - 1
    ''' get the same prompt. Otherwise the batch loads in edit mode, the buttons are switched, and
    ''' DataGrid2's columns are disabled.
    ''' </summary>
    Private Sub btnDetailPass_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDetailPass.Click
        ViewState("DetailPass") = True
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                ' Cell 2 of the batch list holds csmNo, the batch's key.
                LoadGrid2Data(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, 1, strModFlag, ddl_cashRoster.SelectedIndex, True)
                ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
                SetGrid2ColoumnsDisable()
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Same reset as the department filter: the batch list is rebuilt, with page one and no
    ''' selection.
    ''' </summary>
    Private Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The row index travels in the sender's CssClass, read late-bound. The word number is taken
    ''' from that row's link ToolTip and passed as acmWordNum to the production payment page with
    ''' menuID 15A1.
    ''' </summary>
    Protected Sub BtnSetCode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intRowIndex As Integer = sender.cssclass
        Dim strAcmWordNum As String = CType(DataGrid2.Items(intRowIndex).FindControl("LBdgAcmWordNum"), LinkButton).ToolTip
        Response.Redirect("../UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=" & strAcmWordNum)
    End Sub
End Class
