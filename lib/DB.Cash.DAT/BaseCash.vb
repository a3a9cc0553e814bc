Imports ToolsFun

Namespace DB.Cash.DAT

    ''' <summary>Writes cash-in records, draws (cashMain/cashDtl) and return batches (cashMain1/cashDtl1).</summary>
    Public Class BaseCash

        ''' <summary>Adds a cash-in record; "Y" when written.</summary>
        Public Shared Function InsertCashInData(parCinYear As Integer, parCinNo As Integer, parCsmYear As Integer, parCsmNo As Integer, parCinDate As Object, parCinMoney As Double, parCinMemo As String, Optional p8 As Object = Nothing, Optional parCreateUser As String = Nothing, Optional p10 As Object = Nothing, Optional parUpdateUser As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As String
            ' The connection slot is passed as Nothing, so the insert runs only through parSqlCm
            ' and parSqlTrans. cinCreateDate and cinUpdateDate share the single @t value, so a new
            ' record starts with equal stamps. The create and update users come from separate
            ' arguments, and p8 and p10 are not stored. A csmNo of 0 makes the record one of the
            ' opening allotments that GetCashInDT and GetShowCashDT count apart from batch
            ' cash-ins.
            LibSql.Exec("INSERT INTO cashIn (cinYear,cinNo,csmYear,csmNo,cinDate,cinMoney,cinMemo,cinCreateUser,cinCreateDate,cinUpdateUser,cinUpdateDate) VALUES (@y,@n,@sy,@sn,@d,@m,@memo,@cu,@t,@uu,@t)", parSqlCm, Nothing, parSqlTrans,
                "@y", parCinYear, "@n", parCinNo, "@sy", parCsmYear, "@sn", parCsmNo, "@d", ToDbDate(parCinDate), "@m", parCinMoney, "@memo", parCinMemo, "@cu", parCreateUser, "@uu", parUpdateUser, "@t", Now)
            ' "Y" comes back whenever Exec returns without throwing. The affected-row count is not
            ' looked at.
            Return "Y"
        End Function

        ''' <summary>Updates a cash-in record; "Y" when done.</summary>
        Public Shared Function EditCashInData(parCinYear As Integer, parCinNo As Integer, parCsmYear As Integer, parCsmNo As Integer, parCinDate As Object, parCinMoney As Double, parCinMemo As String, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional parUpdateUser As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As String
            ' Rewriting csmYear/csmNo can move a cash-in to another batch, or with csmNo 0 turn it
            ' into an opening allotment. The create user and date are left as they were, and only
            ' the update user and time are refreshed.
            LibSql.Exec("UPDATE cashIn SET csmYear=@sy,csmNo=@sn,cinDate=@d,cinMoney=@m,cinMemo=@memo,cinUpdateUser=@uu,cinUpdateDate=@t WHERE cinYear=@y AND cinNo=@n", parSqlCm, Nothing, parSqlTrans,
                "@y", parCinYear, "@n", parCinNo, "@sy", parCsmYear, "@sn", parCsmNo, "@d", ToDbDate(parCinDate), "@m", parCinMoney, "@memo", parCinMemo, "@uu", parUpdateUser, "@t", Now)
            ' A key that matches no row still yields "Y", because nothing here reads how many rows
            ' changed.
            Return "Y"
        End Function

        ''' <summary>Deletes a cash-in record.</summary>
        Public Shared Sub DeleteCashInData(parCinYear As Integer, parCinNo As Integer, Optional p3 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
            ' Only the cash-in row goes, and p3 is not used. GetCashInDT then shows the batch it
            ' pointed at as not received (cinNo NULL), unless another cash-in names the same
            ' batch.
            LibSql.Exec("DELETE FROM cashIn WHERE cinYear=@y AND cinNo=@n", parSqlCm, Nothing, parSqlTrans, "@y", parCinYear, "@n", parCinNo)
        End Sub

        ''' <summary>Adds a draw (cashMain); "Y" when written.</summary>
        Public Shared Function InsertCashMainData(parYear As Integer, parCsmNo As Integer, parSDate As Object, parEDate As Object, parMemo As String, parCnt As Integer, parMoney As Double, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional parUser As String = Nothing, Optional p13 As Object = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As String
            ' The new draw starts with csmPassFlag '0', and @u fills both creator and updater.
            ' csmKind, csCode and crCode are not written. DrawSql therefore takes the kind and
            ' category from the cashOrderNo row of phase "0" with the same year and number, and
            ' the roster from cashKindUser for that creator, kind and category.
            LibSql.Exec("INSERT INTO cashMain (csmYear,csmNo,csmSDate,csmEDate,csmMemo,csmCnt,csmMoney,csmPassFlag,csmCreateUser,csmCreateDate,csmUpdateUser,csmUpdateDate) VALUES (@y,@n,@sd,@ed,@memo,@c,@m,'0',@u,@t,@u,@t)", parSqlCm, parSqlCn, parSqlTrans,
                "@y", parYear, "@n", parCsmNo, "@sd", ToDbDate(parSDate), "@ed", ToDbDate(parEDate), "@memo", parMemo, "@c", parCnt, "@m", parMoney, "@u", parUser, "@t", Now)
            ' The result is "Y" for any insert that did not throw.
            Return "Y"
        End Function

        ''' <summary>Updates a draw (cashMain); "Y" when done.</summary>
        Public Shared Function EditCashMainData(parYear As Integer, parCsmNo As Integer, parSDate As Object, parEDate As Object, parMemo As String, parCnt As Integer, parMoney As Double, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional parUser As String = Nothing, Optional p13 As Object = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As String
            ' KeyW follows the SET list, and only @y and @n are passed to it besides the new
            ' values. csmPassFlag and the create columns are left untouched.
            LibSql.Exec("UPDATE cashMain SET csmSDate=@sd,csmEDate=@ed,csmMemo=@memo,csmCnt=@c,csmMoney=@m,csmUpdateUser=@u,csmUpdateDate=@t" & KeyW, parSqlCm, parSqlCn, parSqlTrans,
                "@y", parYear, "@n", parCsmNo, "@sd", ToDbDate(parSDate), "@ed", ToDbDate(parEDate), "@memo", parMemo, "@c", parCnt, "@m", parMoney, "@u", parUser, "@t", Now)
            ' The result is "Y" even when the key matched no draw.
            Return "Y"
        End Function

        ''' <summary>Deletes a draw's header.</summary>
        Public Shared Sub DeleteCashMainData(parYear As Integer, parCsmNo As Integer, Optional p3 As Object = Nothing, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional p13 As Object = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
            ' This statement touches cashMain only. The draw's lines in cashDtl go through
            ' DeleteCashDtlData, and the order of the two calls is left to the caller.
            LibSql.Exec("DELETE FROM cashMain" & KeyW, parSqlCm, Nothing, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Adds a line to a draw (cashDtl).</summary>
        Public Shared Sub InsertCashDtlData(parYear As Integer, parCsmNo As Integer, parAcmYear As Integer, parAcmNo As Integer, parAcvNo As Integer, parAcmNo1 As Integer, parAcvNo1 As Integer, parAcmNo2 As Integer, parAcvNo2 As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parAcvSubNo As Integer, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parAcmNoPrv As Integer = 0)
            ' The ten key values go to KPars in the order of the line key: acm year and numbers,
            ' then pay year, pay number and sub number. @y, @n and @prv follow them. An acmNoPrv
            ' of 0 makes LinePart find the actPay row under acmNo itself, through
            ' ISNULL(NULLIF(acmNoPrv,0),acmNo).
            LibSql.Exec("INSERT INTO cashDtl (csmYear,csmNo," & KCols & ",acmNoPrv) VALUES (@y,@n," & KVals & ",@prv)", parSqlCm, parSqlCn, parSqlTrans,
                KPars(New Object() {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}, "@y", parYear, "@n", parCsmNo, "@prv", parAcmNoPrv))
        End Sub

        ''' <summary>Deletes every line of a draw (the key slots are not used).</summary>
        Public Shared Sub DeleteCashDtlData(parYear As Integer, parCsmNo As Integer, Optional p3 As Object = Nothing, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
            ' Only the draw's year and number pick the rows, so every line goes at once. A caller
            ' that rewrites a draw's lines has to insert each kept line again afterwards.
            LibSql.Exec("DELETE FROM cashDtl" & KeyW, parSqlCm, Nothing, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Adds a return batch (cashMain1), approved when parPassFlag is True; "Y" when written.</summary>
        Public Shared Function InsertCashMain1Data(parYear As Integer, parCsmNo As Integer, parKind As String, parSDate As Object, parEDate As Object, parBatchNo As String, parMemo As String, parCnt As Integer, parMoney As Double, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional p13 As Object = Nothing, Optional parUser As String = Nothing, Optional parPassFlag As Boolean = False, Optional p16 As Object = Nothing, Optional p17 As Object = Nothing, Optional p18 As Object = Nothing, Optional p19 As Object = Nothing, Optional p20 As Object = Nothing, Optional p21 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As String
            ' csmUnitPassFlag always starts at '0'. csmPassFlag is '1' only when parPassFlag is
            ' True. No pass user is written, so BatchSql's AccCheckFlag stays '0' even for a batch
            ' inserted as approved, because that flag needs a non-empty csmPassUser.
            LibSql.Exec("INSERT INTO cashMain1 (csmYear,csmNo,csmKind,csmSDate,csmEDate,csmBatchNo,csmMemo,csmCnt,csmMoney,csmPassFlag,csmUnitPassFlag,csmCreateUser,csmCreateDate,csmUpdateUser,csmUpdateDate) VALUES (@y,@n,@k,@sd,@ed,@b,@memo,@c,@m,@pf,'0',@u,@t,@u,@t)", parSqlCm, parSqlCn, parSqlTrans,
                "@y", parYear, "@n", parCsmNo, "@k", parKind, "@sd", ToDbDate(parSDate), "@ed", ToDbDate(parEDate), "@b", parBatchNo, "@memo", parMemo, "@c", parCnt, "@m", parMoney, "@pf", If(parPassFlag, "1", "0"), "@u", parUser, "@t", Now)
            ' The result is "Y" for any insert that did not throw.
            Return "Y"
        End Function

        ''' <summary>Updates a return batch; slots 18-21 (accounting review) and 25-28 (unit review) are written when given; "Y" when done.</summary>
        Public Shared Function EditCashMain1Data(parYear As Integer, parCsmNo As Integer, parKind As String, parSDate As Object, parEDate As Object, parBatchNo As String, parMemo As String, parCnt As Integer, parMoney As Double, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional p13 As Object = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing, Optional parUser As String = Nothing, Optional p17 As Object = Nothing,
                Optional parPassFlag As String = Nothing, Optional parPassDate As Object = Nothing, Optional parPassTime As Object = Nothing, Optional parPassUser As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing,
                Optional parUnitPassFlag As String = Nothing, Optional parUnitPassDate As Object = Nothing, Optional parUnitPassTime As Object = Nothing, Optional parUnitPassUser As String = Nothing, Optional parModFlag As String = Nothing) As String
            ' These columns are rewritten on every call, so the caller has to send the batch's
            ' current kind, dates, batch number, memo, count and money. The create columns are
            ' never touched.
            Dim sql As String = "UPDATE cashMain1 SET csmKind=@k,csmSDate=@sd,csmEDate=@ed,csmBatchNo=@b,csmMemo=@memo,csmCnt=@c,csmMoney=@m,csmUpdateUser=@u,csmUpdateDate=@t"
            ' parPassFlag Nothing leaves the four accounting review columns as they are. An empty
            ' string still writes them: the flag becomes '0' and the date, time and user take
            ' whatever was given. For example, "" with no user clears csmPassUser, and
            ' AccCheckFlag drops to '0'.
            If parPassFlag IsNot Nothing Then sql &= ",csmPassFlag=@pf,csmPassDate=@pd,csmPassTime=@pt,csmPassUser=@pu"
            ' The unit review columns follow the same rule, keyed on parUnitPassFlag.
            If parUnitPassFlag IsNot Nothing Then sql &= ",csmUnitPassFlag=@uf,csmUnitPassDate=@ud,csmUnitPassTime=@ut,csmUnitPassUser=@uu"
            ' All eight review parameters are passed even when their columns are not in the SQL,
            ' and unused ones do nothing. The test = "" is also true for Nothing, but this only
            ' matters inside the branches above.
            LibSql.Exec(sql & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@k", parKind, "@sd", ToDbDate(parSDate), "@ed", ToDbDate(parEDate), "@b", parBatchNo, "@memo", parMemo, "@c", parCnt, "@m", parMoney, "@u", parUser, "@t", Now,
                "@pf", If(parPassFlag = "", "0", parPassFlag), "@pd", ToDbDate(parPassDate), "@pt", ToDbDate(parPassTime), "@pu", parPassUser,
                "@uf", If(parUnitPassFlag = "", "0", parUnitPassFlag), "@ud", ToDbDate(parUnitPassDate), "@ut", ToDbDate(parUnitPassTime), "@uu", parUnitPassUser)
            ' The result is "Y" even when no batch matched the key.
            Return "Y"
        End Function

        ''' <summary>Deletes a return batch's header.</summary>
        Public Shared Sub DeleteCashMain1Data(parYear As Integer, parCsmNo As Integer, Optional p3 As Object = Nothing, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional p13 As Object = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing)
            ' This statement touches cashMain1 only. The lines go through DeleteCashDtl1Data, and
            ' the accounting vouchers through PayVisaToAccData.DeleteAccVisaData.
            LibSql.Exec("DELETE FROM cashMain1" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Deletes every line of a return batch (the key slots hold placeholders).</summary>
        Public Shared Sub DeleteCashDtl1Data(parYear As Integer, parCsmNo As Integer, Optional p3 As Object = Nothing, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing)
            ' Once the lines are gone, PayVisaToAccData.ChkAccExchNo counts no passed line for the
            ' batch. It then deletes the batch's Visa2 lines and returns parAccNo 0.
            LibSql.Exec("DELETE FROM cashDtl1" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Adds a line to a return batch; slots 18-23 are pass flag, unit pass flag, reject cause, (unit reject cause), return flag, (unit return flag).</summary>
        Public Shared Sub InsertCashDtl1Data(parYear As Integer, parCsmNo As Integer, parAcmYear As Integer, parAcmNo As Integer, parAcvNo As Integer, parAcmNo1 As Integer, parAcvNo1 As Integer, parAcmNo2 As Integer, parAcvNo2 As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parAcvSubNo As Integer, parAcmNoPrv As Integer, parDetailNo As Integer,
                Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parPassFlag As String = Nothing, Optional parUnitPassFlag As String = Nothing, Optional parRejectCause As String = Nothing, Optional p21 As Object = Nothing, Optional parReturnFlag As String = Nothing, Optional p23 As Object = Nothing, Optional parAcpPayNo1 As Integer = 0, Optional parAcvSubNo1 As Integer = 0)
            ' parDetailNo is stored in csmOrderFlag. ChkAccExchNo writes it as hfp_DetailNo, and
            ' LinePart returns it as FK_DetailNo. A NULL pass flag counts as '0' under ISNULL, so
            ' such a line stays out of the voucher. p21 and p23 are not stored.
            ' acpPayNo1/acvSubNo1 are kept here, and LinePart reads them from this row for
            ' cashDtl1.
            LibSql.Exec("INSERT INTO cashDtl1 (csmYear,csmNo," & KCols & ",acpPayNo1,acvSubNo1,acmNoPrv,csmOrderFlag,csmPassFlag,csmUnitPassFlag,csmRejectCause,csmReturnFlag) VALUES (@y,@n," & KVals & ",@p1,@s1,@prv,@o,@pf,@uf,@rc,@rf)", parSqlCm, parSqlCn, parSqlTrans,
                KPars(New Object() {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}, "@y", parYear, "@n", parCsmNo, "@p1", parAcpPayNo1, "@s1", parAcvSubNo1, "@prv", parAcmNoPrv, "@o", parDetailNo,
                "@pf", parPassFlag, "@uf", parUnitPassFlag, "@rc", parRejectCause, "@rf", parReturnFlag))
        End Sub

        ''' <summary>Sets a payment's group (batch) number, only where it still holds parOldGroupNo when that is given; "Y" when done.</summary>
        Public Shared Function UpdateActPayGroupNoData(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parGroupNo As String, Optional parOldGroupNo As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As String
            ' The four payment keys pick the actPay row. With parOldGroupNo given, the row changes
            ' only if acpGroupNo still equals it. So a group already changed by someone else, or a
            ' NULL group (NULL never equals @og), is left alone.
            LibSql.Exec("UPDATE actPay SET acpGroupNo=@g WHERE acmYear=@y AND acmNo=@n AND acpPayYear=@py AND acpPayNo=@pn" & If(parOldGroupNo Is Nothing, "", " AND acpGroupNo=@og"), parSqlCm, parSqlCn, parSqlTrans,
                "@g", parGroupNo, "@og", parOldGroupNo, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo)
            ' The result is "Y" whether or not the guard matched a row, so a caller cannot tell
            ' from it that nothing changed.
            Return "Y"
        End Function

    End Class

End Namespace
