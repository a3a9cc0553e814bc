Namespace MyDBTools

    ''' <summary>Commands, parameters and transactions.</summary>
    Public Class DBSqlTool

        ''' <summary>Without a transaction, opens a connection and starts one, filling all three; True when it did (the caller then owns the transaction).</summary>
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            Dim own As Boolean = parSqlTrans Is Nothing
            If own Then
                If parSqlCn Is Nothing Then parSqlCn = MsDbFun.NewConn()
                If parSqlCn.State <> ConnectionState.Open Then parSqlCn.Open()
                parSqlTrans = parSqlCn.BeginTransaction()
            ElseIf parSqlCn Is Nothing Then
                parSqlCn = parSqlTrans.Connection
            End If
            If parSqlCm Is Nothing Then parSqlCm = parSqlCn.CreateCommand()
            parSqlCm.Connection = parSqlCn
            parSqlCm.Transaction = parSqlTrans
            Return own
        End Function

        ''' <summary>A typed parameter; Nothing goes in as NULL.</summary>
        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Return New SqlParameter(parName, parType) With {.Value = If(parValue Is Nothing, DBNull.Value, parValue)}
        End Function

        ''' <summary>Runs a statement with its parameters on the given connection/transaction (else on its own connection); rows changed.</summary>
        Public Shared Function GetDBExec(ByVal parSql As String, Optional ByVal parPars As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            Dim own As SqlConnection = Nothing
            If parSqlTrans IsNot Nothing Then parSqlCn = parSqlTrans.Connection
            If parSqlCn Is Nothing Then
                own = MsDbFun.NewConn()
                own.Open()
                parSqlCn = own
            End If
            Try
                Using c As New SqlCommand(parSql, parSqlCn, parSqlTrans)
                    If parPars IsNot Nothing Then c.Parameters.AddRange(parPars.ToArray())
                    Return c.ExecuteNonQuery()
                End Using
            Finally
                If own IsNot Nothing Then own.Close()
            End Try
        End Function

    End Class

End Namespace
