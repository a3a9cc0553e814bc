Namespace DB.Cash.DAT

    ''' <summary>Single values of the cash module.</summary>
    Public Class ActCashVal

        ''' <summary>Always one row: the total cinMoney of the year's cash-ins, optionally of one cash-in, batch, creator and quoted category list (category: cashIn.csCode or its order-number row of parPhase).</summary>
        Public Shared Function GetCashInVal(ByVal parYear As Integer, Optional ByVal parCinNo As Integer = 0, Optional ByVal parPhase As String = "2", Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
            Dim p As New List(Of Object) From {"@y", parYear, "@cin", parCinNo, "@cy", parCsmYear, "@cn", parCsmNo, "@u", parCreateUser & ""}
            Dim sql As String = "SELECT ISNULL(SUM(I.cinMoney),0) AS cinMoney FROM (SELECT CI.*, " & ActCashDT.CsOf("CI", Val(parPhase & "").ToString(), "cinYear", "cinNo") & " AS cinCsCode FROM cashIn CI) I WHERE I.cinYear=@y" &
                If(parCinNo > 0, " AND I.cinNo=@cin", "") & If(parCsmNo > 0, " AND I.csmYear=@cy AND I.csmNo=@cn", "") & If(parCreateUser & "" <> "", " AND I.cinCreateUser=@u", "") &
                ActCashDT.InList("I.cinCsCode", parCsCode) & " " & parWhereTxt
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

    End Class

End Namespace
