' Stand-in for the portal's sign-in, which is not part of this module. Registered in Web.config at
' Portal/Login.ashx, where CheckSession sends a visitor without a session. It takes a user number, refuses
' one not in basUser, fills the Session keys the pages read and lists the module's menu entries as links.
Imports System.Web.SessionState
Imports ToolsFun

Namespace Portal

    ''' <summary>GET shows the form; POST, or GET with ?UserNo=, signs the person in.</summary>
    Public Class LoginHandler
        Implements IHttpHandler, IRequiresSessionState

        ''' <summary>One instance serves every request.</summary>
        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        ''' <summary>Signs in and lists the menu, or shows the form.</summary>
        Public Sub ProcessRequest(ByVal ctx As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim no As String = Trim(ctx.Request("UserNo") & "")
            Dim h As New Text.StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Sign-in (stand-in)</title></head><body>")
            If no <> "" Then
                Dim dt As DataTable = LibSql.GetDT("SELECT U.usrNo, U.usrName, U.dptCode, D.dptName, U.usrRankNo, U.usrTeamNo, U.usrTeamName FROM basUser U LEFT JOIN basDept D ON D.dptCode=U.dptCode WHERE U.usrNo=@parNo", "@parNo", no)
                If dt.Rows.Count = 0 Then
                    h.Append("<p id=""msg"">Unknown user number: " & HttpUtility.HtmlEncode(no) & "</p>")
                Else
                    Dim r As DataRow = dt.Rows(0), s As HttpSessionState = ctx.Session
                    s("Default_Year") = Today.Year - 1911
                    s("Default_Month") = Today.Month
                    For Each p As String In {"Default_", "Login_"}
                        s(p & "UserNo") = r("usrNo") & ""
                        s(p & "UserName") = r("usrName") & ""
                        s(p & "UnitNo") = r("dptCode") & ""
                        s(p & "UnitName") = r("dptName") & ""
                    Next
                    s("Default_RankNo") = r("usrRankNo") & ""
                    s("default_TeamNo") = r("usrTeamNo") & ""
                    s("default_TeamName") = r("usrTeamName") & ""
                    h.Append("<p id=""msg"">Signed in: " & HttpUtility.HtmlEncode(r("usrName") & "") & "</p><ul id=""menu"">")
                    For Each m As DataRow In LibSql.GetDT("SELECT PK_MnuNo, mnuName, mnuPage FROM sysMenu ORDER BY PK_MnuNo").Rows
                        h.Append("<li><a href=""" & HttpUtility.HtmlAttributeEncode(VirtualPathUtility.ToAbsolute("~/" & m("mnuPage")) & "?MenuID=" & HttpUtility.UrlEncode(m("PK_MnuNo") & "")) & """>" & HttpUtility.HtmlEncode(m("mnuName") & "") & "</a></li>")
                    Next
                    h.Append("</ul>")
                End If
            End If
            h.Append("<form method=""post""><label>User number <input name=""UserNo"" /></label> <input type=""submit"" value=""Sign in"" /></form></body></html>")
            ctx.Response.ContentType = "text/html"
            ctx.Response.Write(h.ToString())
        End Sub

    End Class

End Namespace
