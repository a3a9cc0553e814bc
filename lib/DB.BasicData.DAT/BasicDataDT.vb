Imports ToolsFun

Namespace DB.BasicData.DAT

    ''' <summary>Basic data: units.</summary>
    Public Class BasicDataDT

        ''' <summary>Units (dptCode, dptName) still in use on parStopDate (western date text), optionally of one code or name.</summary>
        Public Shared Function GetDepDT(Optional ByVal parDptCode As String = Nothing, Optional ByVal parDptName As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parStopDate As String = Nothing) As DataTable
            Return LibSql.GetDTOn("SELECT dptCode, dptName FROM basDept WHERE (@parCode IS NULL OR dptCode=@parCode) AND (@parName IS NULL OR dptName=@parName)" &
                " AND (@parStop IS NULL OR dptStopDate IS NULL OR dptStopDate>=@parStop) ORDER BY dptCode", Nothing, parSqlCn, Nothing,
                "@parCode", parDptCode, "@parName", parDptName, "@parStop", If(IsDate(parStopDate), CObj(CDate(parStopDate)), Nothing))
        End Function

    End Class

End Namespace
