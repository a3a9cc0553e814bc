Namespace ToolsFun

    ''' <summary>Messages to the user of the page being rendered.</summary>
    Public Class WebMsgFun

        ''' <summary>Alerts the message: as a startup script of the page, or written out directly, with its charset, when the page ends before it renders (Response.End).</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim ctx As HttpContext = HttpContext.Current
            If ctx Is Nothing Then Exit Sub
            Dim js As String = "alert('" & HttpUtility.JavaScriptStringEncode(parMsg & "") & "');"
            Dim pg As Page = TryCast(ctx.Handler, Page)
            If pg Is Nothing Then
                ctx.Response.Write("<script type=""text/javascript"">" & js & "</script>")
                Exit Sub
            End If
            Dim pend As List(Of String) = TryCast(ctx.Items("WebMsgFun"), List(Of String))
            If pend Is Nothing Then
                pend = New List(Of String)
                ctx.Items("WebMsgFun") = pend
                AddHandler pg.SaveStateComplete, Sub() pend.Clear()
                AddHandler pg.Unload, Sub() If pend.Count > 0 Then ctx.Response.Write("<meta charset=""utf-8""><script type=""text/javascript"">" & String.Join("", pend) & "</script>")
            End If
            If Not pend.Contains(js) Then pend.Add(js)
            pg.ClientScript.RegisterStartupScript(GetType(WebMsgFun), js, js, True)
        End Sub

    End Class

End Namespace
