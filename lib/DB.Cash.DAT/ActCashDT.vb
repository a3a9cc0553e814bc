Namespace DB.Cash.DAT

    ''' <summary>Lists of the cash module: cash-ins, draws, return batches, their payment lines and the fund summary.</summary>
    Public Module ActCashDT

        ''' <summary>SQL: a document's category, its own csCode or else that of its order-number row of the phase.</summary>
        Friend Function CsOf(ByVal a As String, ByVal phase As String, Optional ByVal yr As String = "csmYear", Optional ByVal no As String = "csmNo") As String
            Return "ISNULL(NULLIF(" & a & ".csCode,''),(SELECT MIN(O.csCode) FROM cashOrderNo O WHERE O.cnYear=" & a & "." & yr & " AND O.cnPhase='" & phase & "' AND O.cnNo=" & a & "." & no & "))"
        End Function

        ''' <summary>SQL: a document's roster, its own crCode or else its creator's roster of that kind and category.</summary>
        Private Const CrOf As String = "ISNULL(NULLIF(X.crCode0,''),(SELECT MIN(K.crCode) FROM cashKindUser K WHERE K.cskKind=X.csmKind AND K.cskUser=X.csmCreateUser AND K.csCode=X.csCode)) AS crCode"

        ''' <summary>SQL: the draws (cashMain) with kind, category, roster, category name and month MTH.</summary>
        Friend Function DrawSql() As String
            Return "(SELECT X.*, S.csName, " & CrOf & ", MONTH(X.csmSDate) AS MTH FROM (SELECT M.csmYear, M.csmNo, ISNULL(M.csmKind,(SELECT MIN(O.cnKind) FROM cashOrderNo O WHERE O.cnYear=M.csmYear AND O.cnPhase='0' AND O.cnNo=M.csmNo)) AS csmKind, M.csmSDate, M.csmEDate, M.csmMemo, M.csmCnt, M.csmMoney, M.csmPassFlag, M.csmCreateUser, M.csmCreateDate, M.csmUpdateUser, M.csmUpdateDate, " &
                CsOf("M", "0") & " AS csCode, M.crCode AS crCode0 FROM cashMain M) X LEFT JOIN cashSort S ON S.csCode=X.csCode)"
        End Function

        ''' <summary>SQL: the return batches (cashMain1) with category, roster, flags ('0' for NULL), pass dates as yyyy/MM/dd, UnitPassFlag, AccCheckFlag and MTH.</summary>
        Friend Function BatchSql() As String
            Return "(SELECT X.*, S.csName, " & CrOf & ", ISNULL((SELECT MAX(K.cskUnitPassFlag) FROM cashKindUser K WHERE K.cskKind=X.csmKind AND K.cskUser=X.csmCreateUser),'0') AS UnitPassFlag, CASE WHEN ISNULL(X.csmPassUser,'')<>'' THEN '1' ELSE '0' END AS AccCheckFlag, " &
                "(SELECT MAX(D.csmRejectCause) FROM cashDtl1 D WHERE D.csmYear=X.csmYear AND D.csmNo=X.csmNo) AS csmRejectCause, MONTH(X.csmSDate) AS MTH FROM (SELECT M.csmYear, M.csmNo, M.csmKind, M.csmSDate, M.csmEDate, M.csmADate, M.csmBatchNo, M.csmMemo, M.csmCnt, M.csmMoney, M.csmPassCnt, M.csmPassMoney, " &
                CsOf("M", "1") & " AS csCode, M.crCode AS crCode0, ISNULL(M.csmPassFlag,'0') AS csmPassFlag, CONVERT(varchar(10),M.csmPassDate,111) AS csmPassDate, M.csmPassTime, M.csmPassUser, ISNULL(M.csmUnitPassFlag,'0') AS csmUnitPassFlag, CONVERT(varchar(10),M.csmUnitPassDate,111) AS csmUnitPassDate, M.csmUnitPassUser, M.csmVisaNo, M.csmCreateUser, M.csmCreateDate, M.csmUpdateUser, M.csmUpdateDate FROM cashMain1 M) X LEFT JOIN cashSort S ON S.csCode=X.csCode)"
        End Function

        ''' <summary>" AND col IN (list)" when the quoted list is not empty.</summary>
        Friend Function InList(ByVal col As String, ByVal list As String) As String
            Return If(list & "" <> "", " AND " & col & " IN (" & list & ")", "")
        End Function

        ''' <summary>Adds " AND cond" and its parameter when the value is not empty (or, for a number, above 0).</summary>
        Private Function Cond(ByVal p As List(Of Object), ByVal sql As String, ByVal name As String, ByVal v As Object) As String
            If v Is Nothing OrElse v & "" = "" OrElse (IsNumeric(v) AndAlso Not TypeOf v Is String AndAlso Val(v) <= 0) Then Return ""
            p.Add(name) : p.Add(v)
            Return " AND " & sql
        End Function

        ''' <summary>Month filter on MTH (1-12; "", "0" or Nothing = every month).</summary>
        Private Function MonthCond(ByVal p As List(Of Object), ByVal parMonth As Object, Optional ByVal sql As String = "C1.MTH=@m") As String
            Return Cond(p, sql, "@m", CInt(Val(parMonth & "")))
        End Function

        ''' <summary>Conditions on a return batch C1 from the search dialog's values, sent as a query string (b batch number, n voucher word number, m memo): each a part of the value, as a parameter.</summary>
        Private Function FindCond(ByVal p As List(Of Object), ByVal parFind As String) As String
            Dim f As Specialized.NameValueCollection = HttpUtility.ParseQueryString(parFind & "")
            Dim part = Function(k As String) If(f(k) & "" = "", Nothing, "%" & f(k) & "%")
            Return Cond(p, "C1.csmBatchNo LIKE @fb", "@fb", part("b")) & Cond(p, "C1.csmMemo LIKE @fm", "@fm", part("m")) &
                Cond(p, "EXISTS (SELECT 1 FROM cashDtl1 SD, actMain SM WHERE SD.csmYear=C1.csmYear AND SD.csmNo=C1.csmNo AND SM.acmYear=SD.acmYear AND SM.acmNo=SD.acmNo AND SM.acmWordNum LIKE @fn)", "@fn", part("n"))
        End Function

        ''' <summary>The given where-text, then ORDER BY the given order-text or the default.</summary>
        Private Function Tail(ByVal parWhereTxt As String, ByVal parOrderTxt As String, ByVal defOrder As String) As String
            Return " " & parWhereTxt & " ORDER BY " & If(parOrderTxt & "" <> "", parOrderTxt, defOrder)
        End Function

        ''' <summary>Return batches with their cash-in (cinNo NULL = not yet received) and the opening allotments (csmNo 0); status "1" not received, "2" received; month MTH of cinDate.</summary>
        Public Function GetCashInDT(ByVal parYear As Integer, Optional ByVal parCinNo As Integer = 0, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parStatus As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parSortMonth As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
            Dim p As New List(Of Object) From {"@y", parYear}
            Dim sql As String = "SELECT C1.*" & parSelectTxt & " FROM (SELECT U.*, S.csName FROM (SELECT K.y1 AS csmYear, K.n1 AS csmNo, ISNULL(B.csmBatchNo,'') AS csmBatchNo, B.csmKind, B.csmSDate, B.csmEDate, B.csmADate, B.csmMoney, B.csmPassFlag, ISNULL(B.csCode," & CsOf("CI", "2", "cinYear", "cinNo") & ") AS csCode, " &
                "CI.cinYear, CI.cinNo, CI.cinDate, CI.cinMoney, CI.cinMemo, CI.cinCreateUser, MONTH(CI.cinDate) AS MTH FROM (SELECT csmYear AS y1, csmNo AS n1, 0 AS y2, 0 AS n2 FROM cashMain1 UNION ALL SELECT 0, 0, cinYear, cinNo FROM cashIn WHERE csmNo=0) K LEFT JOIN " & BatchSql() &
                " B ON B.csmYear=K.y1 AND B.csmNo=K.n1 LEFT JOIN cashIn CI ON (K.n1<>0 AND CI.csmYear=K.y1 AND CI.csmNo=K.n1) OR (CI.cinYear=K.y2 AND CI.cinNo=K.n2)) U LEFT JOIN cashSort S ON S.csCode=U.csCode) C1 WHERE ISNULL(C1.cinYear,C1.csmYear)=@y" &
                Cond(p, "C1.cinNo=@cin", "@cin", parCinNo) & If(parCsmNo > 0, Cond(p, "C1.csmNo=@cn", "@cn", parCsmNo) & Cond(p, "C1.csmYear=@cy", "@cy", parCsmYear), "") &
                If(parStatus & "" = "1", " AND C1.cinNo IS NULL", If(parStatus & "" = "2", " AND C1.cinNo IS NOT NULL", "")) &
                MonthCond(p, parSortMonth, "(C1.cinNo IS NULL OR C1.MTH=@m)") & Cond(p, "C1.cinCreateUser=@u", "@u", parCreateUser) & InList("C1.csCode", parCsCode) &
                Tail(parWhereTxt, parOrderTxt, "C1.csmYear, C1.csmNo, C1.cinYear, C1.cinNo")
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

        ''' <summary>Draws (cashMain) of a year with csCode, crCode, csName, csmKind and MTH (month of csmSDate).</summary>
        Public Function GetCashMainDT(ByVal parYear As Integer, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parUnitNo As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As DataTable
            Dim p As New List(Of Object) From {"@y", parYear}
            Dim sql As String = "SELECT C1.*" & parSelectTxt & " FROM " & DrawSql() & " C1 WHERE C1.csmYear=@y" & Cond(p, "C1.csmNo=@no", "@no", parCsmNo) & MonthCond(p, parCsmMonth) &
                Cond(p, "C1.csmCreateUser=@u", "@u", parCreateUser) & Cond(p, "C1.csmCreateUser IN (SELECT usrName FROM basUser WHERE dptCode=@unit)", "@unit", parUnitNo) &
                Cond(p, "C1.csmKind=@k", "@k", parCsmKind) & InList("C1.csCode", parCsCode) & Tail(parWhereTxt, parOrderTxt, "C1.csmNo")
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

        ''' <summary>Return batches (cashMain1 as C1) of a year and kind with pass flags, users and dates, UnitPassFlag, AccCheckFlag (someone reviewed), csName, crCode and MTH; parFind: the search dialog's values (FindCond).</summary>
        Public Function GetCashMain1DT(ByVal parYear As Integer, Optional ByVal parCsmKind As String = Nothing, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmUnitNo As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parFind As String = Nothing) As DataTable
            Dim p As New List(Of Object) From {"@y", parYear}
            Dim sql As String = "SELECT C1.*" & parSelectTxt & " FROM " & BatchSql() & " C1 WHERE C1.csmYear=@y" & Cond(p, "C1.csmKind=@k", "@k", parCsmKind) & Cond(p, "C1.csmNo=@no", "@no", parCsmNo) &
                Cond(p, "C1.csmMemo LIKE @memo", "@memo", If(parCsmMemo & "" = "", Nothing, "%" & parCsmMemo & "%")) & MonthCond(p, parCsmMonth) & Cond(p, "C1.csmCreateUser=@u", "@u", parCreateUser) &
                Cond(p, "C1.csmCreateUser IN (SELECT usrName FROM basUser WHERE dptCode=@unit)", "@unit", parCsmUnitNo) & InList("C1.csCode", parCsCode) & FindCond(p, parFind) & Tail(parWhereTxt, parOrderTxt, "C1.csmNo")
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

        ''' <summary>SQL: one part of a line list; K = the line's keys (a cashDtl/cashDtl1 row or an actPayVisa row), V = its actPayVisa row.</summary>
        Private Function LinePart(ByVal src As String, ByVal own As Boolean, ByVal dtl1 As Boolean, ByVal where As String) As String
            Return "SELECT K.acmYear, K.acmNo, K.acvNo, K.acmNo1, K.acvNo1, K.acmNo2, K.acvNo2, K.acpPayYear, K.acpPayNo, K.acvSubNo, K.acmNoPrv, " & If(dtl1, "K", "V") & ".acpPayNo1, " & If(dtl1, "K", "V") & ".acvSubNo1, " &
                "V.acvPassMoney, M.acmWordNum, M.acmWorkUserNo, A.acvMemo, A.plnPlanCode, L.plnPlanName, A.oulOutlayCode, O.oulOutlayName, P.acpBgtUnitNo, P.acpBgtUnitNo AS UnitNo, P.acpGroupNo, V.FK_VisaNo, " &
                If(Not own, "NULL", If(dtl1, "K.csmOrderFlag", "V.FK_DetailNo")) & " AS FK_DetailNo, " & If(own, "'1' AS OrderFlag, 'checked' AS checkedFlag, 1 AS tmp, ", "'0' AS OrderFlag, NULL AS checkedFlag, 0 AS tmp, ") &
                If(own AndAlso dtl1, "K.csmReturnFlag, K.csmPassFlag, K.csmRejectCause", "NULL AS csmReturnFlag, NULL AS csmPassFlag, NULL AS csmRejectCause") &
                ", CASE WHEN EXISTS(SELECT 1 FROM cashDtl1 R WHERE " & Keys("R", "K") & ") THEN '1' ELSE '0' END AS IsReturn FROM " & src &
                " LEFT JOIN actMain M ON M.acmYear=K.acmYear AND M.acmNo=K.acmNo LEFT JOIN actVoucher A ON A.acmYear=K.acmYear AND A.acmNo=K.acmNo AND A.acvNo=K.acvNo" &
                " LEFT JOIN actPay P ON P.acmYear=K.acmYear AND P.acmNo=ISNULL(NULLIF(K.acmNoPrv,0),K.acmNo) AND P.acpPayYear=K.acpPayYear AND P.acpPayNo=K.acpPayNo" &
                " LEFT JOIN actPlan L ON L.plnPlanCode=A.plnPlanCode LEFT JOIN actOutlay O ON O.oulOutlayCode=A.oulOutlayCode WHERE " & where
        End Function

        ''' <summary>Own lines of ownTb (status 1), candidates (2: actPayVisa lines of the year in no exclTb row, of a cashDtl1 batch only of the kind; fromDraws: held by a draw; optionally of one worker) or both, own first (3).</summary>
        Private Function Lines(ByVal year As Integer, ByVal no As Integer, ByVal status As String, ByVal ownTb As String, ByVal exclTb As String, ByVal fromDraws As Boolean, ByVal kind As String, ByVal user As String, ByVal wordNum As String, ByVal unitCol As String, ByVal whereTxt As String) As DataTable
            Dim p As New List(Of Object) From {"@y", year, "@no", no}
            Dim parts As New List(Of String)
            If status <> "2" Then parts.Add(LinePart(ownTb & " K LEFT JOIN actPayVisa V ON " & Keys("V", "K"), True, ownTb = "cashDtl1", "K.csmYear=@y AND K.csmNo=@no"))
            If status = "2" OrElse status = "3" Then
                Dim w As String = "K.acmYear=@y AND NOT EXISTS(SELECT 1 FROM " & exclTb & " X" &
                    If(exclTb = "cashDtl1", " JOIN cashMain1 Y ON Y.csmYear=X.csmYear AND Y.csmNo=X.csmNo WHERE " & Keys("X", "K") & Cond(p, "Y.csmKind=@k", "@k", kind), " WHERE " & Keys("X", "K")) & ")" &
                    If(fromDraws, " AND EXISTS(SELECT 1 FROM cashDtl X WHERE " & Keys("X", "K") & ")", "") & Cond(p, "M.acmWorkUserNo IN (SELECT usrNo FROM basUser WHERE usrName=@u)", "@u", user)
                parts.Add(LinePart("actPayVisa K JOIN actPayVisa V ON " & Keys("V", "K"), False, False, w))
            End If
            Dim sql As String = "SELECT * FROM (" & String.Join(" UNION ALL ", parts) & ") T WHERE 1=1" & Cond(p, "T.acmWordNum=@w", "@w", wordNum) &
                If(unitCol & "" <> "", InList("T." & unitCol, whereTxt), " " & whereTxt) &
                " ORDER BY T.OrderFlag DESC, T.acmWordNum, T.acmYear, T.acmNo, T.acvNo, T.acmNo1, T.acvNo1, T.acmNo2, T.acvNo2, T.acpPayYear, T.acpPayNo, T.acvSubNo"
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

        ''' <summary>Lines of a draw (phase "0", parTable) or of a batch taken from draws (phase "1"): status 1 own, 2 candidates, 3 both; parUnitFilter column IN the list parWhereTxt, else parWhereTxt as where-text.</summary>
        Public Function GetCashDtlDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal p4 As Object = Nothing, Optional ByVal parTable As String = "cashDtl", Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal parUnitFilter As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parCsmKind As String = Nothing, Optional ByVal p12 As Object = Nothing, Optional ByVal parPhase As String = "0", Optional ByVal parCrCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSortFlag As Boolean = False) As DataTable
            Dim tb As String = If(LCase(parTable & "") = "cashdtl1", "cashDtl1", "cashDtl")
            If parPhase & "" = "1" Then Return Lines(parCsmYear, parCsmNo, parStatus & "", "cashDtl1", "cashDtl1", True, parCsmKind, Nothing, parAcmWordNum, parUnitFilter, parWhereTxt)
            Return Lines(parCsmYear, parCsmNo, parStatus & "", tb, tb, False, Nothing, Nothing, parAcmWordNum, parUnitFilter, parWhereTxt)
        End Function

        ''' <summary>Lines of a return batch (cashDtl1): status 1 own, 2 candidates in no batch of the kind (of the user's vouchers unless parUserFlag "0"), 3 both, own first.</summary>
        Public Function GetCashDtl1DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parPassFlag As String = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal parModFlag As String = Nothing, Optional ByVal parUserName As String = Nothing, Optional ByVal parUserFlag As String = Nothing, Optional ByVal p11 As Object = Nothing, Optional ByVal parCrCode As String = Nothing, Optional ByVal parDetailPass As Boolean = False, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSortFlag As Boolean = False, Optional ByVal p16 As Object = Nothing, Optional ByVal parCsmKind As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal p19 As Object = Nothing) As DataTable
            Return Lines(parCsmYear, parCsmNo, parStatus & "", "cashDtl1", "cashDtl1", False, parCsmKind, If(parUserFlag & "" = "0", Nothing, parUserName), parAcmWordNum, Nothing, Nothing)
        End Function

        ''' <summary>One row: InitalCinMoney (opening allotments), TotalPay (draws) and TotalCinMoney (cash-ins for batches) of a year, optionally of a creator, draw kind and quoted category list.</summary>
        Public Function GetShowCashDT(ByVal parYear As Integer, Optional ByVal parUserName As String = Nothing, Optional ByVal parCsmKind As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
            Dim p As New List(Of Object) From {"@y", parYear}
            Dim u As String = Cond(p, "cinCreateUser=@u", "@u", parUserName)
            Dim cin As String = "(SELECT ISNULL(SUM(I.cinMoney),0) FROM (SELECT CI.*, " & CsOf("CI", "2", "cinYear", "cinNo") & " AS cinCsCode FROM cashIn CI) I WHERE I.cinYear=@y" & u & InList("I.cinCsCode", parCsCode)
            Dim sql As String = "SELECT " & cin & " AND I.csmNo=0) AS InitalCinMoney, (SELECT ISNULL(SUM(C1.csmMoney),0) FROM " & DrawSql() & " C1 WHERE C1.csmYear=@y" & If(u = "", "", " AND C1.csmCreateUser=@u") &
                Cond(p, "C1.csmKind=@k", "@k", parCsmKind) & InList("C1.csCode", parCsCode) & ") AS TotalPay, " & cin & " AND I.csmNo<>0) AS TotalCinMoney"
            Return ToolsFun.LibSql.GetDT(sql, p.ToArray())
        End Function

    End Module

End Namespace
