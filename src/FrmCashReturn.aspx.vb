' Declares the server controls and instance fields of an ASP.NET web form page. Controls are
' declared WithEvents so Handles clauses can bind to their events, and the fields hold defaults,
' login details, flags and DataTables that the page's methods share while one request runs.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports Microsoft.VisualBasic

Imports System.Text.UTF8Encoding
Imports System.Data
Imports System.Math

Imports InformationSecurityDefense
Imports ToolsFun
Imports MyDBTools
Imports DB.Base.BIZ
Imports DB.Cash.DAT
Imports BIZ.Cash.DAT
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.ActToOldAcc.BIZ

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region " Web 表单设计器生成的代码 "

    ''' <summary>
    ''' ASP.NET fills these fields by matching each field name to a control ID in the page markup,
    ''' so renaming one here without changing the markup leaves that field Nothing.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents cbCskUser As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txt_Point As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_csmKind As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txt_acmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents ibtn_FromScan As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btn_Reload As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents savescrollpos As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents btnDetailPass As System.Web.UI.WebControls.Button
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ibtnSearchAcmWordNum As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents ddl_Sort As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_PassFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents UCSDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCEDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents sqlds_Unit As System.Web.UI.WebControls.SqlDataSource

#End Region

    ''' <summary>
    ''' ASP.NET creates a new Page instance for each request, so every field below starts again from
    ''' its initializer on each postback.
    ''' </summary>
    Dim intDefMonth As Integer    ''默认的月
    Dim BindFlag As Boolean = False
    Dim intAddNo As Integer    ''增加报支开始单号
    Dim strDefUserNo As String    ''默认工号
    Dim strDefDepNo As String    ''默认组织代码
    Dim strDefDepName As String    ''默认组织（名称）
    Dim strDefRankNo As String    ''默认部门条件采购权限
    Dim strDefTeamNo As String    ''默认科室代码
    Dim strDefTeamName As String    ''默认科室（名称）
    Dim strLoginDepNo As String
    Dim strLoginUserName As String
    Dim strLoginUserNo As String
    Dim strLoginDepName As String
    ''' <summary>
    ''' Created with New, so it is never Nothing but starts with no columns or rows. The DataTable
    ''' fields declared without New start as Nothing and must be assigned before use.
    ''' </summary>
    Dim objGrid2DT As New DataTable
    Dim objCashKindPassDT As DataTable
    Dim strUnitFilter As String
    ''' <summary>
    ''' Status and kind flags like this one start as the string "0" rather than Nothing.
    ''' </summary>
    Dim strCskStatus As String = "0"
    Dim tmpUserList As String
    Dim tmpDepList As String
    Dim objDT_CashKindUser As DataTable    ''现金单据领取人
    Dim strCsCodeList As String
    Dim objDT_CashKindPassUser As DataTable    ''现金单据决行人
    Dim strCsmKind As String = "0"
    ''' <summary>
    ''' The only Public field, so code outside this class can read it.
    ''' </summary>
    Public strShowCashPath As String

    Dim strAutoPass As String = "0"
    Dim FromScanFlag As Boolean = False
    Dim SortFlag As Boolean = False

    Dim objDT_KeyAndGroupNo As New DataTable

    ''' <summary>
    ''' Has no initializer, so it starts False on every request, like the other Boolean flags.
    ''' </summary>
    Dim ReloadFlag As Boolean

    Dim strMyself As String

    ''' <summary>
    ''' The constructor does nothing. All per-request setup comes from the field initializers above.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
