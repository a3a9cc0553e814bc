Namespace DB.Cash.DAT

    ''' <summary>Account codes of the payment module.</summary>
    Public Class ActAccCode

        ''' <summary>The non-outlay codes (actNonOutlay: nolCode, nolName) of a year, plan and unit: lines of such a plan need no outlay category.</summary>
        Public Shared Function GetNonOutlayCodeDT(ByVal parYear As Integer, ByVal parPlanCode As String, ByVal parUnitNo As String) As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT nolYear, plnPlanCode, nolUnitNo, nolCode, nolName FROM actNonOutlay WHERE nolYear=@y AND plnPlanCode=@p AND nolUnitNo=@u ORDER BY nolCode", "@y", parYear, "@p", parPlanCode & "", "@u", parUnitNo & "")
        End Function

    End Class

End Namespace
