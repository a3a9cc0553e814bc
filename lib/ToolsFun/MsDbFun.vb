Imports System.Configuration

Namespace ToolsFun

    ''' <summary>Connections and small database helpers of the web pages.</summary>
    Public Class MsDbFun

        ''' <summary>The connection string "CashDb" of the site's (or test's) configuration.</summary>
        Public Shared Function GetSqlConnStr() As String
            Return ConfigurationManager.ConnectionStrings("CashDb").ConnectionString
        End Function

        ''' <summary>A new, closed connection to the cash database.</summary>
        Public Shared Function NewConn(Optional ByVal parConnStr As String = Nothing, Optional ByVal parDbName As String = Nothing) As SqlConnection
            Return New SqlConnection(If(String.IsNullOrEmpty(parConnStr), GetSqlConnStr(), parConnStr))
        End Function

        ''' <summary>Runs the command text that the caller has set, on the given connection and transaction.</summary>
        Public Shared Function GetDbExec(ByVal parSqlCm As SqlCommand, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            If parSqlCn IsNot Nothing Then parSqlCm.Connection = parSqlCn
            If parSqlTrans IsNot Nothing Then parSqlCm.Transaction = parSqlTrans
            Return parSqlCm.ExecuteNonQuery()
        End Function

        ''' <summary>The next number of a table's number column within a year (largest + increment).</summary>
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parYearField As String, ByVal parYear As Integer, ByVal parNoField As String, ByVal parInc As Integer, Optional ByVal parFlag As Boolean = False, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            Dim o As Object = LibSql.Scalar("SELECT ISNULL(MAX(" & parNoField & "),0) FROM " & parTable & " WHERE " & parYearField & "=@parYear", Nothing, parSqlCn, parSqlTrans, "@parYear", parYear)
            Return CInt(Val(o & "")) + parInc
        End Function

    End Class

End Namespace
