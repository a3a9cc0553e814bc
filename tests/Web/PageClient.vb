Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Drives a page of the running site as a browser would: signs in through the sign-in stand-in, loads a page,
''' keeps its form fields (hidden view state included) and posts them back after the test changes some.
''' </summary>
Public Class PageClient
    Public Shared ReadOnly SiteUrl As String = ConfigurationManager.AppSettings("SiteUrl")
    Private ReadOnly http As HttpClient
    Public Html As String
    Public Url As Uri
    Public Fields As New Dictionary(Of String, String)
    Private buttons As New HashSet(Of String)
    Private disabled As New HashSet(Of String)

    Public Sub New(Optional ByVal userNo As String = Nothing)
        http = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = True})
        If userNo IsNot Nothing Then [Get]("Portal/Login.ashx?UserNo=" & userNo)
    End Sub

    ''' <summary>Loads a page (path relative to the site) and reads its form.</summary>
    Public Function [Get](ByVal path As String) As String
        Return Take(http.GetAsync(New Uri(New Uri(SiteUrl), path)).Result)
    End Function

    ''' <summary>Posts the form back, as a click on a submit button or as a __doPostBack of a control.</summary>
    Public Function Post(Optional ByVal button As String = Nothing, Optional ByVal eventTarget As String = "") As String
        Dim f As New Dictionary(Of String, String)(Fields)
        f("__EVENTTARGET") = eventTarget
        f("__EVENTARGUMENT") = ""
        If button IsNot Nothing Then f(button) = "x"
        For Each name As String In disabled : f.Remove(name) : Next    ' a browser posts no disabled field
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Take(http.PostAsync(New Uri(Url, action), New FormUrlEncodedContent(f)).Result)
    End Function

    Private Function Take(ByVal r As HttpResponseMessage) As String
        Html = r.Content.ReadAsStringAsync().Result
        Url = r.RequestMessage.RequestUri
        Fields.Clear() : disabled.Clear()
        For Each m As Match In Regex.Matches(Html, "<input\s[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name"), type As String = Attr(m.Value, "type").ToLower()
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            If m.Value.Contains("disabled=") Then disabled.Add(name)
            Fields(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\s[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Value.Substring(0, m.Value.IndexOf(">"c)).Contains("disabled=") Then disabled.Add(WebUtility.HtmlDecode(m.Groups(1).Value))
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "<option[^>]*>", RegexOptions.IgnoreCase)
            If opt.Success Then Fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = Attr(opt.Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(10), ChrW(13)))
        Next
        Return Html
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
    End Function

    ''' <summary>The messages the page alerts (ToolsFun.WebMsgFun.Show), in order.</summary>
    Public Function Messages() As List(Of String)
        Dim l As New List(Of String)
        For Each m As Match In Regex.Matches(Html, "alert\('((?:[^'\\]|\\.)*)'\);")
            l.Add(Regex.Unescape(m.Groups(1).Value))
        Next
        Return l
    End Function

    ''' <summary>The option values of a drop-down list in the page.</summary>
    Public Function Options(ByVal name As String) As List(Of String)
        Dim l As New List(Of String)
        Dim m As Match = Regex.Match(Html, "<select\s[^>]*name=""" & Regex.Escape(name) & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        For Each o As Match In Regex.Matches(m.Groups(1).Value, "<option[^>]*value=""([^""]*)""")
            l.Add(WebUtility.HtmlDecode(o.Groups(1).Value))
        Next
        Return l
    End Function
End Class
