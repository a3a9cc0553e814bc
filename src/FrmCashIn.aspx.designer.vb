Partial Public Class FrmCashIn

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBCinYear control.
    '''</summary>
    Protected WithEvents TBCinYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCinNo control.
    '''</summary>
    Protected WithEvents TBCinNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddl_cashSort control.
    '''</summary>
    Protected WithEvents ddl_cashSort As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBCinDate control.
    '''</summary>
    Protected WithEvents TBCinDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCinMoney control.
    '''</summary>
    Protected WithEvents TBCinMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMemo control.
    '''</summary>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnPhrase control.
    '''</summary>
    Protected WithEvents BtnPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBCsmYear control.
    '''</summary>
    Protected WithEvents TBCsmYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCsmNo control.
    '''</summary>
    Protected WithEvents TBCsmNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnAdd control.
    '''</summary>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit control.
    '''</summary>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete control.
    '''</summary>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave control.
    '''</summary>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel control.
    '''</summary>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch control.
    '''</summary>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint control.
    '''</summary>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnAddInital control.
    '''</summary>
    Protected WithEvents BtnAddInital As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql control.
    '''</summary>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql control.
    '''</summary>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt control.
    '''</summary>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 control.
    '''</summary>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DDLSortMonth control.
    '''</summary>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_Sort control.
    '''</summary>
    Protected WithEvents ddl_Sort As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortStatus control.
    '''</summary>
    Protected WithEvents DDLSortStatus As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UCDate control.
    '''</summary>
    Protected WithEvents UCDate As Global.ComponentArt.Web.UI.Calendar
End Class
