Option Strict On
Option Explicit On


Partial Public Class FrmCashReject

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，從檔案的設計碼區塊移至程式碼隱藏檔。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DGCash 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，從檔案的設計碼區塊移至程式碼隱藏檔。
    '''</remarks>
    Protected WithEvents DGCash As Global.System.Web.UI.WebControls.DataGrid
End Class
