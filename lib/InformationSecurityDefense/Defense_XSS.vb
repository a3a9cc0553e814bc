Namespace InformationSecurityDefense

    ''' <summary>Defence against script injection.</summary>
    Public Class Defense_XSS

        ''' <summary>Encodes markup characters. parType 0 encodes only &lt; and &gt; (keeping quotes and ampersands of values and where-text the page reuses in SQL); otherwise &amp; &quot; ' too.</summary>
        Public Shared Function XSSHtmlEncode(ByVal parValue As Object, Optional ByVal parType As Integer = 1) As String
            Dim s As String = parValue & ""
            If parType <> 0 Then s = s.Replace("&", "&amp;").Replace("""", "&quot;").Replace("'", "&#39;")
            Return s.Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

    End Class

End Namespace
