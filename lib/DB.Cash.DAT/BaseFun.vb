Imports ToolsFun

Namespace DB.Cash.DAT

    ''' <summary>Sets and withdraws the accounting (pass) and unit approvals of return batches and their lines.</summary>
    Public Class BaseFun

        ''' <summary>Accounting approval of a batch; with AutoPass "1" the unit approval follows it, else it takes parUnitFlag; a blank voucher number clears the batch's.</summary>
        Public Shared Sub UpdateAccPassFlag(parYear As Integer, parCsmNo As Integer, parFlag As String, parDate As Object, parUser As String, parVisaNo As String, parSqlCn As SqlConnection, parSqlCm As SqlCommand, parSqlTrans As SqlTransaction, Optional parAutoPass As String = Nothing, Optional parUnitFlag As String = Nothing)
            Dim sql As String = "UPDATE cashMain1 SET csmPassFlag=@f,csmPassDate=@d,csmPassTime=@t,csmPassUser=@u"
            If parAutoPass = "1" Then
                sql &= ",csmUnitPassFlag=@f,csmUnitPassDate=@d,csmUnitPassTime=@t,csmUnitPassUser=@u"
            ElseIf parUnitFlag IsNot Nothing Then
                sql &= ",csmUnitPassFlag=@uf"
            End If
            If parVisaNo IsNot Nothing Then sql &= ",csmVisaNo=@v"
            LibSql.Exec(sql & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@f", parFlag, "@d", ToDbDate(parDate), "@t", Now, "@u", parUser, "@uf", parUnitFlag, "@v", VisaNo(parVisaNo))
        End Sub

        ''' <summary>Unit approval of a batch.</summary>
        Public Shared Sub UpdateAccUnitPassFlag(parYear As Integer, parCsmNo As Integer, parFlag As String, parDate As Object, parUser As String, parVisaNo As String, parSqlCn As SqlConnection, parSqlCm As SqlCommand, parSqlTrans As SqlTransaction)
            LibSql.Exec("UPDATE cashMain1 SET csmUnitPassFlag=@f,csmUnitPassDate=@d,csmUnitPassTime=@t,csmUnitPassUser=@u" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@f", parFlag, "@d", ToDbDate(parDate), "@t", Now, "@u", parUser)
        End Sub

        ''' <summary>Accounting approval from the review list (on the given connection and transaction, else its own); parUnitFlag "1" passes the unit too, "0" leaves it.</summary>
        Public Shared Sub UpdateVerifyAccPassFlag(parYear As Integer, parCsmNo As Integer, parFlag As String, parUnitFlag As String, parUser As String, parDate As Object, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing, Optional p9 As Object = Nothing, Optional p10 As Object = Nothing, Optional p11 As Object = Nothing, Optional p12 As Object = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parReject As String = "0")
            UpdateAccPassFlag(parYear, parCsmNo, parFlag, parDate, parUser, Nothing, parSqlCn, parSqlCm, parSqlTrans, parUnitFlag, Nothing)
        End Sub

        ''' <summary>Sets the accounting pass and return flags of every line of a batch (on the given connection and transaction, else its own); parUnitFlag "1" passes the unit too; a given reason (slot 6, else 7) is stored.</summary>
        Public Shared Sub UpdateVerifyAccPassFlag_Dtl1(parYear As Integer, parCsmNo As Integer, parFlag As String, parUnitFlag As String, Optional p5 As Object = Nothing, Optional parReason As String = Nothing, Optional parReason2 As String = Nothing, Optional p8 As Object = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parReject As String = "0")
            Dim r As String = If(parReason, parReason2)
            LibSql.Exec("UPDATE cashDtl1 SET csmPassFlag=@f,csmReturnFlag=@f" & If(parUnitFlag = "1", ",csmUnitPassFlag='1'", "") & If(r Is Nothing, "", ",csmRejectCause=@r") & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@f", parFlag, "@r", r)
        End Sub

        ''' <summary>Unit approval from the review list (on the given connection and transaction, else its own).</summary>
        Public Shared Sub UpdateVerifyAccUnitPassFlag(parYear As Integer, parCsmNo As Integer, parFlag As String, parUser As String, parDate As Object, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parReject As String = "0")
            UpdateAccUnitPassFlag(parYear, parCsmNo, parFlag, parDate, parUser, Nothing, parSqlCn, parSqlCm, parSqlTrans)
        End Sub

        ''' <summary>Sets the unit pass flag of every line of a batch (on the given connection and transaction, else its own).</summary>
        Public Shared Sub UpdateVerifyAccUnitPassFlag_Dtl1(parYear As Integer, parCsmNo As Integer, parFlag As String, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parReject As String = "0")
            LibSql.Exec("UPDATE cashDtl1 SET csmUnitPassFlag=@f" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@f", parFlag)
        End Sub

    End Class

End Namespace
