Imports ToolsFun

Namespace DB.SystemData.DAT

    ''' <summary>System data: the module's menu entries.</summary>
    Public Module SysDataDT

        ''' <summary>The menu row of a MenuID as column name to value (PK_MnuNo, mnuName, mnuPage, mnuMode); empty when there is none.</summary>
        Public Function GetMenuModeDT(ByVal parMnuNo As String, Optional ByVal parSqlCn As SqlConnection = Nothing) As SortedList
            Dim sl As New SortedList(StringComparer.OrdinalIgnoreCase)
            Dim dt As DataTable = LibSql.GetDTOn("SELECT PK_MnuNo, mnuName, mnuPage, mnuMode FROM sysMenu WHERE PK_MnuNo=@parMnuNo", Nothing, parSqlCn, Nothing, "@parMnuNo", parMnuNo)
            If dt.Rows.Count > 0 Then
                For Each c As DataColumn In dt.Columns
                    sl(c.ColumnName) = dt.Rows(0)(c)
                Next
            End If
            Return sl
        End Function

    End Module

End Namespace
