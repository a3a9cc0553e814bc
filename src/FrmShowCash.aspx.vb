' Shows the logged-in user's cash totals for the default year: the initial funds, total paid out,
' total received, the amount not yet recovered and the remaining balance. Each load reads the
' session defaults and fetches the default user's cash kinds. Their codes become a quoted,
' comma-separated list that filters the totals query unless a category is picked in the dropdown.
' The dropdown is bound only on the first request, so its selection survives postbacks.
Imports System.Data.SqlClient

Public Class FrmShowCash
    Inherits System.Web.UI.Page
    Dim intDefYear, intDefMonth As Integer
    Dim strLoginDepNo As String
    Dim strLoginUserName As String
    Dim strLoginUserNo As String
    Dim strLoginDepName As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim objCashKindDT As DataTable
    Dim strCsCodeList As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefYear = CType(Session("Default_Year"), Integer)
        intDefMonth = CType(Session("Default_Month"), Integer)
        strLoginDepName = CType(Session("Login_UnitName"), String)
        strLoginUserName = CType(Session("Login_UserName"), String)
        strLoginDepNo = CType(Session("Login_UnitNo"), String)
        strLoginUserNo = CType(Session("Login_UserNo"), String)
        strDefUserNo = CType(Session("Default_UserNo"), String)
        strDefUserName = CType(Session("Default_UserName"), String)

        objCashKindDT = DB.Cash.DAT.CtrlSet.GetCashKindUserDT("0", strDefUserName)
        If objCashKindDT.Rows.Count > 0 Then
            ' For codes A and O'B, this gives 'A','O''B'.
            strCsCodeList = GetCsCodeListData(objCashKindDT)
        End If

        If Not IsPostBack Then
            '初始化DDL控制项
            BindDDLControlData()
        End If

        ' A chosen category is quoted into a one-item list in the same form as strCsCodeList. With
        ' no choice, the full list is used, and that list stays empty when the user has no cash
        ' kinds.
        Dim ObjCashDT As DataTable = DB.Cash.DAT.ActCashDT.GetShowCashDT(intDefYear, strLoginUserName, "", IIf(ddl_Sort.SelectedValue <> "", "'" & Replace(ddl_Sort.SelectedValue, "'", "''") & "'", strCsCodeList))
        '初始、总支出、总收入、未回收、机动资金
        If ObjCashDT.Rows.Count > 0 Then
            ' Appending "" turns DBNull into an empty string, which Val reads as 0. "#,0" adds
            ' thousands separators and rounds to whole units.
            LBInital.Text = Format(Val(ObjCashDT.Rows(0)("InitalCinMoney") & ""), "#,0")
            LBPayTotal.Text = Format(Val(ObjCashDT.Rows(0)("TotalPay") & ""), "#,0")
            LBInTotal.Text = Format(Val(ObjCashDT.Rows(0)("TotalCinMoney") & ""), "#,0")
            ' Unrecovered is paid minus received: 500 paid and 200 received gives 300.
            LBUnInTotal.Text = Format((Val(ObjCashDT.Rows(0)("TotalPay") & "") - Val(ObjCashDT.Rows(0)("TotalCinMoney") & "")), "#,0")
            ' Balance is initial minus paid plus received: 1000 - 500 + 200 = 700.
            LBMoneyLeft.Text = Format((Val(ObjCashDT.Rows(0)("InitalCinMoney") & "") - Val(ObjCashDT.Rows(0)("TotalPay") & "") + Val(ObjCashDT.Rows(0)("TotalCinMoney") & "")), "#,0")
        End If
    End Sub

    Public Sub BindDDLControlData()
        ' This depends on Page_Load having filled strCsCodeList first. The user name is passed
        ' only when that user has cash kinds.
        ddl_Sort.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT("0", IIf(strCsCodeList = "", "", strDefUserName))
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
    End Sub

    Public Function GetCsCodeListData(ByVal objDT As DataTable) As String
        Dim strCsCodeList As String = ""
        If objDT.Rows.Count > 0 Then
            Dim i As Integer = 0
            For i = 0 To objDT.Rows.Count - 1
                strCsCodeList = strCsCodeList & "'" & Replace(objDT.Rows(i)("csCode") & "", "'", "''") & "'" & ","
            Next
        End If
        If strCsCodeList <> "" Then
            If Microsoft.VisualBasic.Right(strCsCodeList, 1) = "," Then
                strCsCodeList = Mid(strCsCodeList, 1, strCsCodeList.Length - 1)
            End If
        Else
            ' With no rows, this returns a single empty quoted item instead of an empty string.
            strCsCodeList = "''"
        End If
        Return strCsCodeList
    End Function

End Class
