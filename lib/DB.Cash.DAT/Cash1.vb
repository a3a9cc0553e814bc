Imports ToolsFun

Namespace DB.Cash.DAT

    ''' <summary>Approval flags of one line of a return batch.</summary>
    Public Class Cash1

        ''' <summary>Writes one line's pass flag (1), unit pass flag (2; in mod 2 the unit flag is kept, or follows the pass flag with AutoPass "1", as on the batch) and return flag (3); slot 4 (unit return flag) has no column; a voucher number given in 17/18 is stored (blank clears it).</summary>
        Public Shared Sub GetUpdateData(parPassFlag As String, parUnitPassFlag As String, parReturnFlag As String, parUnitReturnFlag As String, parYear As Integer, parCsmNo As Integer,
                parAcmYear As Integer, parAcmNo As Integer, parAcvNo As Integer, parAcmNo1 As Integer, parAcvNo1 As Integer, parAcmNo2 As Integer, parAcvNo2 As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parAcvSubNo As Integer,
                parVisaNo As String, parUnitVisaNo As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTrans As SqlTransaction,
                Optional parModFlag As String = Nothing, Optional parAutoPass As String = Nothing, Optional parKind As String = "1", Optional parAcpPayNo1 As Integer = 0, Optional parAcvSubNo1 As Integer = 0)
            If parModFlag = "2" Then parUnitPassFlag = If(parAutoPass = "1", parPassFlag, Nothing)
            Dim sql As String = "UPDATE cashDtl" & parKind & " SET csmPassFlag=@f,csmReturnFlag=@rf" & If(parUnitPassFlag Is Nothing, "", ",csmUnitPassFlag=@uf")
            If parVisaNo IsNot Nothing Then sql &= ",csmVisaNo=@v"
            If parUnitVisaNo IsNot Nothing Then sql &= ",csmUnitVisaNo=@uv"
            LibSql.Exec(sql & " WHERE csmYear=@y AND csmNo=@n AND acpPayNo1=@p1 AND acvSubNo1=@s1 AND" & KWhere, parSqlCm, parSqlCn, parSqlTrans,
                KPars(New Object() {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}, "@y", parYear, "@n", parCsmNo, "@p1", parAcpPayNo1, "@s1", parAcvSubNo1,
                "@f", parPassFlag, "@uf", parUnitPassFlag, "@rf", parReturnFlag, "@v", VisaNo(parVisaNo), "@uv", VisaNo(parUnitVisaNo)))
        End Sub

    End Class

End Namespace
