Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class FrmSearchMore
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each of these fields is refilled by Page_Load on every request, postbacks included, so the
    ''' search and row handlers always see the current query string and session values.
    ''' </summary>
    Dim cskKind As String = ""
    Dim cnPhase As String = ""
    Dim strDefUserName As String = ""
    Dim intDefYear As Integer        'Default_Year
    Dim strDefModFlag As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        cskKind = Request("cskKind")
        cnPhase = Request("cnPhase")
        strDefUserName = Session("Default_UserName")
        intDefYear = Session("Default_Year")
        strDefModFlag = Request("mod")
        If Not IsPostBack Then
        End If

    End Sub

    Private Sub LoadGVData(ByVal acmWordNum As String)
        ' The grid is rebound with the current year, phase, kind, user name and mod flag, plus the
        ' search text.
        Dim dt As DataTable = DB.Cash.DAT.SearchAcmWordNum.GetCashDT(intDefYear, acmWordNum, cnPhase, cskKind, strDefUserName, strDefModFlag)
        GV.DataSource = dt
        GV.DataBind()
        ' Only phase "0" or "1" changes which of the first two columns shows; any other value
        ' keeps the visibility set in the markup.
        If cnPhase = "0" Then
            GV.Columns(0).Visible = True
            GV.Columns(1).Visible = False
        ElseIf cnPhase = "1" Then
            GV.Columns(0).Visible = False
            GV.Columns(1).Visible = True
        End If


    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' Trim drops outer spaces, so " A12 " is searched as "A12".
        LoadGVData(Trim(Me.txtAcmWordNum.Text))
    End Sub

    Private Sub GV_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GV.RowCreated

        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow AndAlso e.Row.DataItem IsNot Nothing Then   'rows rebuilt from view state on a postback have no data
            e.Row.Attributes("onmouseout") = "this.runtimeStyle.backgroundColor=''"
            e.Row.Attributes("onmouseover") = "this.runtimeStyle.backgroundColor='#FFCC99'"
            ' Phase "0" sends csmNo to fnGetInfo; every other phase sends csmBatchNo. The page
            ' then closes its own window.
            If cnPhase = "0" Then
                e.Row.Attributes("onclick") = "fnGetInfo('" & DataBinder.Eval(e.Row.DataItem, "csmNo") & "');window.close();"
            Else
                e.Row.Attributes("onclick") = "fnGetInfo('" & DataBinder.Eval(e.Row.DataItem, "csmBatchNo") & "');window.close();"
            End If

        End If

    End Sub

End Class
