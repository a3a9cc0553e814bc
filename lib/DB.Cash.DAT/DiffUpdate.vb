Imports ToolsFun

Namespace DB.Cash.DAT

    ''' <summary>Recomputes the count and totals of a draw (suffix "") or return batch (suffix "1") from its lines.</summary>
    Public Class DiffUpdate

        ''' <summary>Line money of the batch: FROM cashDtl{s} D JOIN actPayVisa V ... WHERE the batch.</summary>
        Private Shared Function Lines(s As String) As String
            Return " FROM cashDtl" & s & " D JOIN actPayVisa V ON " & Keys("V", "D") & " WHERE D.csmYear=@y AND D.csmNo=@n"
        End Function

        ''' <summary>Sets count and money from the lines and returns them as CNT and totalMoney.</summary>
        Public Shared Function UpdateCashCntMoneyDT(parYear As Integer, parCsmNo As Integer, Optional parKind As String = "", Optional parSqlCm As SqlCommand = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As DataTable
            LibSql.Exec("UPDATE cashMain" & parKind & " SET csmCnt=(SELECT COUNT(*) FROM cashDtl" & parKind & KeyW & "),csmMoney=(SELECT ISNULL(SUM(V.acvPassMoney),0)" & Lines(parKind) & ")" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
            Return LibSql.GetDTOn("SELECT csmCnt AS CNT,csmMoney AS totalMoney FROM cashMain" & parKind & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Function

        ''' <summary>Sets the passed count and money of a return batch from its passed lines.</summary>
        Public Shared Sub UpdateCashMainPassDT(parYear As Integer, parCsmNo As Integer, Optional parKind As String = "1", Optional parSqlCm As SqlCommand = Nothing, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
            Dim p As String = " AND ISNULL(D.csmPassFlag,'0')='1'"
            LibSql.Exec("UPDATE cashMain" & parKind & " SET csmPassCnt=(SELECT COUNT(*) FROM cashDtl" & parKind & " D WHERE D.csmYear=@y AND D.csmNo=@n" & p & "),csmPassMoney=(SELECT ISNULL(SUM(V.acvPassMoney),0)" & Lines(parKind) & p & ")" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo)
        End Sub

        ''' <summary>Stores the given total and the line count in the batch, then its passed count and money.</summary>
        Public Shared Sub UpdateCashMainDT(parYear As Integer, parCsmNo As Integer, parKind As String, parSqlCm As SqlCommand, parSqlCn As SqlConnection, parSqlTrans As SqlTransaction, parMoney As Double)
            LibSql.Exec("UPDATE cashMain" & parKind & " SET csmMoney=@m,csmCnt=(SELECT COUNT(*) FROM cashDtl" & parKind & KeyW & ")" & KeyW, parSqlCm, parSqlCn, parSqlTrans, "@y", parYear, "@n", parCsmNo, "@m", parMoney)
            UpdateCashMainPassDT(parYear, parCsmNo, parKind, parSqlCm, parSqlCn, parSqlTrans)
        End Sub

    End Class

End Namespace
