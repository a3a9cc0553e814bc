Namespace ToolsFun

    ''' <summary>
    ''' Runs the library's own parameterised SQL. Parameters come as name/value pairs
    ''' ("@parYear", 113, "@parNo", 5); Nothing goes in as NULL. A statement runs on the
    ''' caller's command, transaction or connection when one is handed in (in that order of
    ''' preference), else on a connection of its own that is closed afterwards.
    ''' </summary>
    Public Module LibSql

        Private Function Prepare(ByVal sql As String, ByVal cmd As SqlCommand, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal pars() As Object, ByRef own As SqlConnection) As SqlCommand
            Dim c As SqlCommand
            If cmd IsNot Nothing AndAlso cmd.Connection IsNot Nothing Then
                c = New SqlCommand(sql, cmd.Connection, If(tran, cmd.Transaction))
            ElseIf tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then
                c = New SqlCommand(sql, tran.Connection, tran)
            ElseIf conn IsNot Nothing Then
                If conn.State <> ConnectionState.Open Then conn.Open()
                c = New SqlCommand(sql, conn)
            Else
                own = MsDbFun.NewConn()
                own.Open()
                c = New SqlCommand(sql, own)
            End If
            If pars IsNot Nothing Then
                For i As Integer = 0 To pars.Length - 2 Step 2
                    c.Parameters.AddWithValue(CStr(pars(i)), If(pars(i + 1) Is Nothing, DBNull.Value, pars(i + 1)))
                Next
            End If
            Return c
        End Function

        ''' <summary>Reads a query into a DataTable.</summary>
        Public Function GetDT(ByVal sql As String, ByVal ParamArray pars() As Object) As DataTable
            Return GetDTOn(sql, Nothing, Nothing, Nothing, pars)
        End Function

        ''' <summary>Reads a query into a DataTable on the caller's command, connection or transaction.</summary>
        Public Function GetDTOn(ByVal sql As String, ByVal cmd As SqlCommand, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal ParamArray pars() As Object) As DataTable
            Dim own As SqlConnection = Nothing
            Try
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(Prepare(sql, cmd, conn, tran, pars, own))
                    da.Fill(dt)
                End Using
                Return dt
            Finally
                If own IsNot Nothing Then own.Close()
            End Try
        End Function

        ''' <summary>Runs a statement and returns the number of rows it changed.</summary>
        Public Function Exec(ByVal sql As String, ByVal cmd As SqlCommand, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal ParamArray pars() As Object) As Integer
            Dim own As SqlConnection = Nothing
            Try
                Return Prepare(sql, cmd, conn, tran, pars, own).ExecuteNonQuery()
            Finally
                If own IsNot Nothing Then own.Close()
            End Try
        End Function

        ''' <summary>Returns the first column of the first row, or Nothing.</summary>
        Public Function Scalar(ByVal sql As String, ByVal cmd As SqlCommand, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal ParamArray pars() As Object) As Object
            Dim own As SqlConnection = Nothing
            Try
                Dim o As Object = Prepare(sql, cmd, conn, tran, pars, own).ExecuteScalar()
                Return If(o Is DBNull.Value, Nothing, o)
            Finally
                If own IsNot Nothing Then own.Close()
            End Try
        End Function

    End Module

End Namespace
