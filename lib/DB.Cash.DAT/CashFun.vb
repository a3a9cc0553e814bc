Imports ToolsFun

Namespace DB.Cash.DAT

    ''' <summary>Batch numbers of the return batches, and SQL pieces shared by the cash writers.</summary>
    Public Module CashFun

        ''' <summary>Selects one draw or batch (csmYear, csmNo) by @y and @n.</summary>
        Friend Const KeyW As String = " WHERE csmYear=@y AND csmNo=@n"
        ''' <summary>The ten key columns, their parameters @k1..@k10, and a match on them.</summary>
        Friend Const KCols As String = "acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo"
        Friend Const KVals As String = "@k1,@k2,@k3,@k4,@k5,@k6,@k7,@k8,@k9,@k10"
        Friend Const KWhere As String = " acmYear=@k1 AND acmNo=@k2 AND acvNo=@k3 AND acmNo1=@k4 AND acvNo1=@k5 AND acmNo2=@k6 AND acvNo2=@k7 AND acpPayYear=@k8 AND acpPayNo=@k9 AND acvSubNo=@k10 "

        ''' <summary>SQL: the ten line keys of a equal to those of b.</summary>
        Friend Function Keys(ByVal a As String, ByVal b As String) As String
            Dim s As New List(Of String)
            For Each c As String In KCols.Split(","c)
                s.Add(a & "." & c & "=" & b & "." & c)
            Next
            Return String.Join(" AND ", s)
        End Function

        ''' <summary>The name/value pairs of more, then @k1..@k10 with the ten keys.</summary>
        Friend Function KPars(keys() As Object, ParamArray more() As Object) As Object()
            Dim l As New List(Of Object)(more)
            For i As Integer = 0 To 9
                l.Add("@k" & (i + 1)) : l.Add(keys(i))
            Next
            Return l.ToArray()
        End Function

        ''' <summary>A voucher number given as text: Nothing (NULL) when blank or 0.</summary>
        Friend Function VisaNo(v As String) As Object
            If Val(v) = 0 Then Return Nothing
            Return CInt(Val(v))
        End Function

        ''' <summary>ROC date text (113/05/01), other date text or a Date, as a Date; Nothing when blank.</summary>
        Friend Function ToDbDate(v As Object) As Object
            If TypeOf v Is Date Then Return v
            Dim s As String = Trim(v & "")
            If s = "" Then Return Nothing
            Dim p() As String = s.Split("/"c, "-"c, "."c)
            If p.Length = 3 AndAlso p(0).Length <= 3 AndAlso p(2).Length <= 2 Then Return New Date(CInt(p(0)) + 1911, CInt(p(1)), CInt(p(2)))
            Return CDate(s)
        End Function

        ''' <summary>The next batch number of a year: three digits of year and four of sequence ("1130001").</summary>
        Public Function GetNewCsmBatchNo(parYear As Integer, Optional ByRef parChk As Boolean = True, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As String
            Dim pfx As String = Right("00" & parYear, 3)
            Dim o As Object = LibSql.Scalar("SELECT MAX(csmBatchNo) FROM cashMain1 WHERE csmYear=@y AND csmBatchNo LIKE @p", Nothing, parSqlCn, parSqlTrans, "@y", parYear, "@p", pfx & "____")
            parChk = True
            Return pfx & Format(CInt(Val(Right(o & "", 4))) + 1, "0000")
        End Function

        ''' <summary>True when no other batch of the year holds the number; with parThrow a duplicate raises an error.</summary>
        Public Function ChkCsmBatchNo(parBatchNo As String, parYear As Integer, parCsmNo As Integer, Optional parThrow As Boolean = True, Optional ByRef parChk As Boolean = True, Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing) As Boolean
            parChk = CInt(LibSql.Scalar("SELECT COUNT(*) FROM cashMain1 WHERE csmYear=@y AND csmBatchNo=@b AND csmNo<>@n", Nothing, parSqlCn, parSqlTrans, "@y", parYear, "@b", parBatchNo, "@n", parCsmNo)) = 0
            If Not parChk AndAlso parThrow Then Throw New Exception("撥還批號" & parBatchNo & "已被使用，請重新存檔。")
            Return parChk
        End Function

    End Module

End Namespace
