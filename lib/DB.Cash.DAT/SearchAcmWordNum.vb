Namespace DB.Cash.DAT

    ''' <summary>Finds the documents that hold a voucher number.</summary>
    Public Class SearchAcmWordNum

        ''' <summary>Draws (phase "0", cashDtl) or return batches (other phases, cashDtl1) of a year and kind holding a line whose acmWordNum contains the text: csmYear, csmNo, csmBatchNo, csmSDate, csmMemo, csmMoney.</summary>
        Public Shared Function GetCashDT(ByVal parYear As Integer, ByVal parAcmWordNum As String, ByVal parPhase As String, Optional ByVal parKind As String = Nothing, Optional ByVal parUserName As String = Nothing, Optional ByVal parModFlag As String = Nothing) As DataTable
            Dim draw As Boolean = parPhase & "" = "0"
            Dim sql As String = "SELECT DISTINCT C1.csmYear, C1.csmNo, " & If(draw, "NULL", "C1.csmBatchNo") & " AS csmBatchNo, C1.csmSDate, C1.csmMemo, C1.csmMoney FROM " &
                If(draw, ActCashDT.DrawSql() & " C1 JOIN cashDtl", "cashMain1 C1 JOIN cashDtl1") & " D ON D.csmYear=C1.csmYear AND D.csmNo=C1.csmNo JOIN actMain A ON A.acmYear=D.acmYear AND A.acmNo=D.acmNo" &
                " WHERE C1.csmYear=@y AND A.acmWordNum LIKE @w" & If(parKind & "" <> "", " AND C1.csmKind=@k", "") & " ORDER BY C1.csmNo"
            Return ToolsFun.LibSql.GetDT(sql, "@y", parYear, "@w", "%" & parAcmWordNum & "%", "@k", parKind & "")
        End Function

    End Class

End Namespace
