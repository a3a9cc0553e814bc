Imports ToolsFun
Imports DB.Cash.DAT

Namespace DB.BaseSql.DAT

    ''' <summary>The accounting system's vouchers of a return batch: Visa1Tbl{year} (voucher) and Visa2Tbl{year} (its lines); a year without them raises SQL error 208.</summary>
    Public Class PayVisaToAccData

        ''' <summary>Deletes the batch's voucher lines and clears the review date of their vouchers.</summary>
        Public Shared Sub DeleteAccVisaData(parYear As Integer, p2 As Object, p3 As Object, p4 As Object, p5 As Object, p6 As Object, parCsmNo As Integer, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
            Dim w As String = " WHERE hfp_CsmYear=@y AND hfp_CsmNo=@n"
            LibSql.Exec("UPDATE Visa1Tbl" & parYear & " SET hfv_PassDate=NULL WHERE hfv_VisaNo IN (SELECT hfp_VisaNo FROM Visa2Tbl" & parYear & w & ")", parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
            LibSql.Exec("DELETE FROM Visa2Tbl" & parYear & w, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Writes the batch's passed lines as the lines of its voucher (the number its payment lines carry, else the next of the year), links the payment lines and the batch to it, and returns the number in parAccNo (0 with no passed line); parFlag "0" clears the voucher's transfer number.</summary>
        Public Shared Sub ChkAccExchNo(parYear As Integer, p2 As Object, p3 As Object, p4 As Object, p5 As Object, p6 As Object, p7 As Object, p8 As Object, p9 As Object, p10 As Object, parCsmNo As Integer, p12 As Object, parFlag As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTrans As SqlTransaction, ByRef parAccNo As Integer)
            Dim t1 As String = "Visa1Tbl" & parYear, t2 As String = "Visa2Tbl" & parYear
            Dim fw As String = " FROM cashDtl1 D JOIN actPayVisa V ON " & CashFun.Keys("V", "D") & " WHERE D.csmYear=@y AND D.csmNo=@n AND ISNULL(D.csmPassFlag,'0')='1'"
            Dim x As Func(Of String, Object, Integer) = Function(sql, v) LibSql.Exec(sql, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@v", v)
            x("DELETE FROM " & t2 & " WHERE hfp_CsmYear=@y AND hfp_CsmNo=@n", Nothing)
            Dim r As DataRow = LibSql.GetDTOn("SELECT COUNT(*) AS c,MAX(V.FK_VisaNo) AS v" & fw, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo).Rows(0)
            parAccNo = 0
            If CInt(r("c")) = 0 Then Return
            Dim no As Integer = CInt(Val(r("v") & ""))
            If no = 0 Then no = CInt(Val(LibSql.Scalar("SELECT MAX(hfv_VisaNo) FROM " & t1, parSqlCm, parSqlCn, parSqlTrans) & "")) + 1
            If CInt(LibSql.Scalar("SELECT COUNT(*) FROM " & t1 & " WHERE hfv_VisaNo=@v", parSqlCm, parSqlCn, parSqlTrans, "@v", no)) = 0 Then
                LibSql.Exec("INSERT INTO " & t1 & " (hfv_VisaNo,hfv_VisaDate) VALUES (@v,@d)", parSqlCm, parSqlCn, parSqlTrans, "@v", no, "@d", Today)
            End If
            x("INSERT INTO " & t2 & " (hfp_VisaNo,hfp_DetailNo,hfp_CsmYear,hfp_CsmNo,hfp_AcpGroupNo,hfp_Money) SELECT @v,D.csmOrderFlag,D.csmYear,D.csmNo,M.csmBatchNo,V.acvPassMoney" & Replace(fw, " JOIN actPayVisa", " JOIN cashMain1 M ON M.csmYear=D.csmYear AND M.csmNo=D.csmNo JOIN actPayVisa"), no)
            x("UPDATE " & t1 & " SET hfv_PassDate=(SELECT csmPassDate FROM cashMain1 WHERE csmYear=@y AND csmNo=@n),hfv_Money=(SELECT SUM(hfp_Money) FROM " & t2 & " WHERE hfp_VisaNo=@v)" & If(parFlag = "0", ",hfv_ExchNo=NULL", "") & " WHERE hfv_VisaNo=@v", no)
            x("UPDATE actPayVisa SET FK_VisaNo=@v WHERE EXISTS (SELECT 1 FROM cashDtl1 D WHERE D.csmYear=@y AND D.csmNo=@n AND ISNULL(D.csmPassFlag,'0')='1' AND " & CashFun.Keys("actPayVisa", "D") & ")", no)
            x("UPDATE cashMain1 SET csmVisaNo=@v WHERE csmYear=@y AND csmNo=@n", no)
            x("UPDATE cashDtl1 SET csmVisaNo=@v WHERE csmYear=@y AND csmNo=@n AND ISNULL(csmPassFlag,'0')='1'", no)
            parAccNo = no
        End Sub

    End Class

End Namespace
