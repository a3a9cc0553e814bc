Imports ToolsFun
Imports DB.Cash.DAT

Namespace BIZ.Cash.DAT

    ''' <summary>Keeps saved batches in step with the payment lines.</summary>
    Public Class CachChange

        ''' <summary>While editing, drops the lines of a draw (suffix "") or return batch ("1") whose payment line no longer exists; returns how many.</summary>
        Public Shared Function CheckDiffrenceData(parKind As String, parYear As Integer, parCsmNo As Integer, Optional parDtl As String = "", Optional parStatus As Object = "edit") As Integer
            If parStatus & "" <> "edit" Then Return 0
            Return LibSql.Exec("DELETE FROM cashDtl" & parDtl & " WHERE csmYear=@y AND csmNo=@n AND NOT EXISTS (SELECT 1 FROM actPayVisa V WHERE " & CashFun.Keys("V", "cashDtl" & parDtl) & ")", Nothing, Nothing, Nothing, "@y", parYear, "@n", parCsmNo)
        End Function

    End Class

End Namespace
