Namespace DB.Cash.DAT

    ''' <summary>Cash-kind settings: categories, rosters, kind users and their units and pass users, order numbers.</summary>
    Public Class CtrlSet

        ''' <summary>" WHERE 1=1" plus "AND column=@pN" for each (column, value) pair whose value is not empty; adds the parameters to pars.</summary>
        Friend Shared Function Filter(ByVal pars As List(Of Object), ByVal ParamArray cv() As Object) As String
            Dim s As String = " WHERE 1=1"
            For i As Integer = 0 To cv.Length - 2 Step 2
                If cv(i + 1) & "" <> "" Then
                    s &= " AND " & cv(i) & "=@p" & i
                    pars.Add("@p" & i) : pars.Add(cv(i + 1))
                End If
            Next
            Return s
        End Function

        ''' <summary>Runs a statement on the caller's connection/transaction; "Y" when it changed a row (or always when anyRows), else "N".</summary>
        Private Shared Function Run(ByVal sql As String, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal anyRows As Boolean, ByVal ParamArray pars() As Object) As String
            Return If(ToolsFun.LibSql.Exec(sql, Nothing, conn, tran, pars) > 0 OrElse anyRows, "Y", "N")
        End Function

        Private Const KuCols As String = "SELECT ku.cskKind, ku.cskUser, ku.csCode, cs.csName, ku.crCode, cr.crName, ku.cskStatus, ku.cskUnitPassFlag FROM cashKindUser ku LEFT JOIN cashSort cs ON cs.csCode=ku.csCode LEFT JOIN cashRoster cr ON cr.crCode=ku.crCode"

        ''' <summary>Categories (csCode, csName) of a kind (csKind NULL = every kind); with a user name only that user's (cashKindUser).</summary>
        Public Shared Function GetCashCsDT(ByVal parKind As String, Optional ByVal parUser As String = Nothing) As DataTable
            Dim w As String = If(parKind & "" <> "", " WHERE ISNULL(csKind,@k)=@k", " WHERE 1=1")
            If parUser & "" <> "" Then w &= " AND csCode IN (SELECT csCode FROM cashKindUser WHERE cskKind=@k AND cskUser=@u)"
            Return ToolsFun.LibSql.GetDT("SELECT csCode, csName FROM cashSort" & w & " ORDER BY csCode", "@k", parKind & "", "@u", parUser & "")
        End Function

        ''' <summary>Kind-user rows (cskKind, cskUser, csCode, csName, crCode, crName, cskStatus) of a kind; with a user name only that user's.</summary>
        Public Shared Function GetCashKindUserDT(ByVal parKind As String, Optional ByVal parUser As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing) As DataTable
            Dim p As New List(Of Object)
            Return ToolsFun.LibSql.GetDT(KuCols & Filter(p, "ku.cskKind", parKind, "ku.cskUser", parUser) & " ORDER BY ku.cskUser, ku.csCode, ku.crCode", p.ToArray())
        End Function

        ''' <summary>Rosters (crCode, crName) given to kind users of a kind, optionally of one user and one category (slot 9).</summary>
        Public Shared Function GetCashCrDT(ByVal parKind As String, Optional ByVal parUser As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
            Dim p As New List(Of Object)
            Return ToolsFun.LibSql.GetDT("SELECT DISTINCT cr.crCode, cr.crName FROM cashRoster cr JOIN cashKindUser ku ON ku.crCode=cr.crCode" & Filter(p, "ku.cskKind", parKind, "ku.cskUser", parUser, "ku.csCode", parCsCode) & " ORDER BY cr.crCode", p.ToArray())
        End Function

        ''' <summary>Every roster (crCode, crName).</summary>
        Public Shared Function GetCashRosterDT(Optional ByVal p1 As Object = Nothing, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing) As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT crCode, crName FROM cashRoster ORDER BY crCode")
        End Function

        ''' <summary>Every category (csCode, csName).</summary>
        Public Shared Function GetCashSortDT() As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT csCode, csName FROM cashSort ORDER BY csCode")
        End Function

        ''' <summary>Categories (csCode, csName, csuUser) of the kind users whose pass user is parUser.</summary>
        Public Shared Function GetCashSortUserDT(Optional ByVal parCsCode As String = Nothing, Optional ByVal parKind As String = Nothing, Optional ByVal parUser As String = Nothing) As DataTable
            Dim p As New List(Of Object)
            Return ToolsFun.LibSql.GetDT("SELECT ku.csCode, cs.csName, MIN(ku.cskUser) AS csuUser FROM cashKindUserPass up JOIN cashKindUser ku ON ku.cskKind=up.cskKind AND ku.cskUser=up.cskUser JOIN cashSort cs ON cs.csCode=ku.csCode" & Filter(p, "ku.csCode", parCsCode, "up.cskKind", parKind, "up.cupPassUser", parUser) & " GROUP BY ku.csCode, cs.csName ORDER BY ku.csCode", p.ToArray())
        End Function

        ''' <summary>The next order number (largest + 1) of a phase, kind, year and category.</summary>
        Public Shared Function GetMaxCnOrderNoData(ByVal parPhase As String, ByVal parKind As String, ByVal parUser As String, ByVal parYear As Integer, Optional ByVal parCsCode As String = "", Optional ByVal parCrCode As String = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing, Optional ByVal p10 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            Dim o As Object = ToolsFun.LibSql.Scalar("SELECT ISNULL(MAX(cnOrderNo),0) FROM cashOrderNo WHERE cnPhase=@ph AND cnKind=@kind AND cnYear=@year AND csCode=@cs", Nothing, parSqlCn, parSqlTrans, "@ph", parPhase & "", "@kind", parKind & "", "@year", parYear, "@cs", parCsCode & "")
            Return CInt(Val(o & "")) + 1
        End Function

        ''' <summary>Records a document's order number; "Y" when stored.</summary>
        Public Shared Function InsertCashOrderNoData(ByVal parCsCode As String, ByVal parPhase As String, ByVal parKind As String, ByVal parNo As Integer, ByVal parYear As Integer, ByVal parOrderNo As Integer, Optional ByVal parOrderText As String = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("INSERT INTO cashOrderNo (csCode, cnPhase, cnKind, cnNo, cnYear, cnOrderNo, cnOrderTxt) VALUES (@cs, @ph, @kind, @no, @year, @ord, @txt)", parSqlCn, parSqlTrans, False, "@cs", parCsCode & "", "@ph", parPhase & "", "@kind", parKind & "", "@no", parNo, "@year", parYear, "@ord", parOrderNo, "@txt", parOrderText)
        End Function

        ''' <summary>Removes a document's order number (any category when parCsCode is empty); "Y" when one was removed.</summary>
        Public Shared Function DeleteCashOrderNoData(ByVal parCsCode As String, ByVal parPhase As String, ByVal parKind As String, ByVal parYear As Integer, ByVal parNo As Integer, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Dim p As New List(Of Object)
            Dim w As String = Filter(p, "cnPhase", parPhase & "", "cnKind", parKind & "", "cnYear", parYear, "cnNo", parNo, "csCode", parCsCode)
            Return Run("DELETE FROM cashOrderNo" & w, parSqlCn, parSqlTrans, False, p.ToArray())
        End Function

        ''' <summary>Gives a user a category and roster in a kind; "Y" when stored.</summary>
        Public Shared Function InsertCashKindUserData(ByVal parKind As String, ByVal parUser As String, ByVal parCsCode As String, ByVal parCrCode As String, Optional ByVal p5 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("INSERT INTO cashKindUser (cskKind, cskUser, csCode, crCode) VALUES (@kind, @user, @cs, @cr)", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@cs", parCsCode & "", "@cr", parCrCode & "")
        End Function

        ''' <summary>Sets the category and roster of a user in a kind; "Y" when a row changed.</summary>
        Public Shared Function UpdateCashKindUserData(ByVal parKind As String, ByVal parUser As String, ByVal parCsCode As String, ByVal parCrCode As String, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("UPDATE cashKindUser SET csCode=@cs, crCode=@cr WHERE cskKind=@kind AND cskUser=@user", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@cs", parCsCode & "", "@cr", parCrCode & "")
        End Function

        ''' <summary>Removes a user's category in a kind; "Y" when a row was removed.</summary>
        Public Shared Function DeleteCashKindUserData(ByVal parKind As String, ByVal parUser As String, ByVal parCsCode As String, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("DELETE FROM cashKindUser WHERE cskKind=@kind AND cskUser=@user AND csCode=@cs", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@cs", parCsCode & "")
        End Function

        ''' <summary>Adds a kind user with its unit-pass flag (cskUnitPassFlag); "Y" when stored.</summary>
        Public Shared Function InsertKindUserData(ByVal parKind As String, ByVal parUser As String, ByVal parStatus As String, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("INSERT INTO cashKindUser (cskKind, cskUser, cskUnitPassFlag) VALUES (@kind, @user, @st)", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@st", parStatus)
        End Function

        ''' <summary>Sets a kind user's unit-pass flag (cskUnitPassFlag, slot 5); "Y" when a row changed.</summary>
        Public Shared Function UpdateKindUserData(ByVal parKind As String, ByVal parUser As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal parStatus As String = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("UPDATE cashKindUser SET cskUnitPassFlag=@st WHERE cskKind=@kind AND cskUser=@user", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@st", parStatus)
        End Function

        ''' <summary>Adds a visible unit (department code) to a kind user; "Y" when stored.</summary>
        Public Shared Function InsertUnitData(ByVal parKind As String, ByVal parUnit As String, ByVal parUser As String, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("INSERT INTO cashKindUnit (cskKind, csuUser, csuUnit) VALUES (@kind, @user, @unit)", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@unit", parUnit)
        End Function

        ''' <summary>Removes all units of a kind user; "Y" also when there were none.</summary>
        Public Shared Function DeleteUnitData(ByVal parKind As String, ByVal parUser As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("DELETE FROM cashKindUnit WHERE cskKind=@kind AND csuUser=@user", parSqlCn, parSqlTrans, True, "@kind", parKind, "@user", parUser)
        End Function

        ''' <summary>Adds a pass user (proxy) to a kind user; "Y" when stored.</summary>
        Public Shared Function InsertUserPassData(ByVal parKind As String, ByVal parUser As String, ByVal parPassUser As String, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("INSERT INTO cashKindUserPass (cskKind, cskUser, cupPassUser) VALUES (@kind, @user, @pass)", parSqlCn, parSqlTrans, False, "@kind", parKind, "@user", parUser, "@pass", parPassUser)
        End Function

        ''' <summary>Removes all pass users of a kind user; "Y" also when there were none.</summary>
        Public Shared Function DeleteUserPassData(ByVal parKind As String, ByVal parUser As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Return Run("DELETE FROM cashKindUserPass WHERE cskKind=@kind AND cskUser=@user", parSqlCn, parSqlTrans, True, "@kind", parKind, "@user", parUser)
        End Function

        ''' <summary>Units (csuUnit, dptName) of a kind user.</summary>
        Public Shared Function GetSelectUnitData(ByVal parKind As String, ByVal parUser As String) As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT u.csuUnit, d.dptName FROM cashKindUnit u LEFT JOIN basDept d ON d.dptCode=u.csuUnit WHERE u.cskKind=@kind AND u.csuUser=@user ORDER BY u.csuUnit", "@kind", parKind, "@user", parUser)
        End Function

        ''' <summary>Pass users (cupPassUser) of a kind user.</summary>
        Public Shared Function GetSelectUserPassData(ByVal parKind As String, ByVal parUser As String) As DataTable
            Return ToolsFun.LibSql.GetDT("SELECT cskUser AS cupCskUser, cupPassUser FROM cashKindUserPass WHERE cskKind=@kind AND cskUser=@user ORDER BY cupPassUser", "@kind", parKind, "@user", parUser)
        End Function

    End Class

End Namespace
