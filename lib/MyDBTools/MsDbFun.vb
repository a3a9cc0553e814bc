Namespace MyDBTools

    ''' <summary>Connections, as ToolsFun.MsDbFun.</summary>
    Public Class MsDbFun

        ''' <summary>A new, closed connection to the cash database.</summary>
        Public Shared Function NewConn() As SqlConnection
            Return ToolsFun.MsDbFun.NewConn()
        End Function

    End Class

End Namespace
