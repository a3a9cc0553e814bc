Namespace DB.BaseSql.DAT

    ''' <summary>Connection helpers of the base SQL layer.</summary>
    Public Class BaseFun

        ''' <summary>As MyDBTools.DBSqlTool.CheckConnection: True when it opened the connection and transaction (the caller owns them).</summary>
        Public Shared Function ChecMSDbCon(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            Return MyDBTools.DBSqlTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        End Function

    End Class

End Namespace
