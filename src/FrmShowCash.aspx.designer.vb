Option Strict On
Option Explicit On


Partial Public Class FrmShowCash

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''LBInital control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBInital As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBPayTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBPayTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBInTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBInTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBUnInTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBUnInTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBMoneyLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBMoneyLeft As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddl_Sort control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_Sort As Global.System.Web.UI.WebControls.DropDownList
End Class
