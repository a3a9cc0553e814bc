' On each page load, fetches cash detail rows through ActCashDT.GetCashDtlDT for fixed year 98 and
' number 0, and binds them to the DGCash grid.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ComponentArt.Web.UI
Imports DB.Cash.DAT

Partial Public Class FrmCashReject
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadDGCashData(98, 0)
    End Sub

    ''' <summary>
    ''' When the caller omits parStatus, "1" is used, as it is for the Page_Load call.
    ''' </summary>
    Private Sub LoadDGCashData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1")
        Dim oDT As DataTable = ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", "1", Nothing, Nothing, Nothing, Nothing, Nothing, 0, "0", Nothing, Nothing, False)
        DGCash.DataSource = oDT
        ' The rows show in the grid only after DataBind.
        DGCash.DataBind()
    End Sub

End Class
