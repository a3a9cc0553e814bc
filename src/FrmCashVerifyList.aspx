<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashVerifyList.aspx.vb" Inherits="UI.Cash.Web.FrmCashVerifyList" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>批次審核</title></head>
<body>
<form id="form1" runat="server">
<div>
  <asp:Label ID="Label2" runat="server" Text="審核日期" /> <asp:TextBox ID="txt_PassDate" runat="server" />
  <asp:Button ID="btn_Save" runat="server" Text="儲存" />
  <asp:Label ID="Label1" runat="server" Text="每頁筆數" /> <asp:TextBox ID="TBPageQty" runat="server" AutoPostBack="True" />
  共 <asp:Label ID="lab_Count" runat="server" /> 筆
</div>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn HeaderText="審核"><ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="撥還批號"><ItemTemplate><asp:Label ID="lab_ItemNum" runat="server" Text='<%# Eval("csmBatchNo") %>' ToolTip='<%# Eval("csmNo") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="csmNo" HeaderText="序號" />
    <asp:BoundColumn DataField="csmYear" HeaderText="年度" />
    <asp:BoundColumn DataField="csmSDate" HeaderText="開始日期" DataFormatString="{0:yyyy/MM/dd}" />
    <asp:BoundColumn DataField="csmEDate" HeaderText="結束日期" DataFormatString="{0:yyyy/MM/dd}" />
    <asp:BoundColumn DataField="csmCnt" HeaderText="筆數" />
    <asp:BoundColumn DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
    <asp:BoundColumn DataField="csmMemo" HeaderText="備註" />
    <asp:TemplateColumn HeaderText="建立者"><ItemTemplate><asp:Label ID="LBCreateUser" runat="server" Text='<%# Eval("csmCreateUser") %>' ToolTip='<%# Eval("AccCheckFlag") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="會計"><ItemTemplate><asp:Label ID="LBcsmPassFlag" runat="server" Text='<%# Eval("csmPassFlag") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="單位"><ItemTemplate><asp:Label ID="LBcsmUnitPassFlag" runat="server" Text='<%# Eval("csmUnitPassFlag") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="退回原因"><ItemTemplate><asp:TextBox ID="txt_RejectCause" runat="server" Text='<%# Eval("csmRejectCause") %>' /></ItemTemplate></asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
