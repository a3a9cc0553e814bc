Namespace DB.Cash.DAT

    ''' <summary>Cash kinds and the people they are given to.</summary>
    Public Class CashKind

        ''' <summary>Kind-user rows (cskKind, cskUser, csCode, crCode, cskStatus) of a kind, one per visible unit (可視單位); with a user name only that user's.</summary>
        Public Shared Function GetCashKindDT(ByVal parKind As String, Optional ByVal p2 As Object = Nothing, Optional ByVal parUser As String = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal parModFlag As String = Nothing) As DataTable
            Dim p As New List(Of Object)
            Return ToolsFun.LibSql.GetDT("SELECT ku.cskKind, ku.cskUser, ku.csCode, ku.crCode, ku.cskStatus, u.csuUnit AS [可視單位] FROM cashKindUser ku LEFT JOIN cashKindUnit u ON u.cskKind=ku.cskKind AND u.csuUser=ku.cskUser" & CtrlSet.Filter(p, "ku.cskKind", parKind, "ku.cskUser", parUser) & " ORDER BY ku.cskUser, ku.csCode", p.ToArray())
        End Function

        ''' <summary>Everyone who can be made a kind user (usrName).</summary>
        Public Shared Function GetPersonDT() As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT usrNo, usrName FROM basUser WHERE usrStopDate IS NULL ORDER BY usrName")
        End Function

    End Class

End Namespace
