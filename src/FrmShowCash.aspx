<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmShowCash.aspx.vb" Inherits="UI.Cash.Web.FrmShowCash" %>
<html>
<head><meta charset="utf-8" /><title>零用金概況</title></head>
<body>
<form id="form1" runat="server">
分類<asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" AppendDataBoundItems="True"><asp:ListItem Value="">全部</asp:ListItem></asp:DropDownList>
<table>
<tr><td>期初</td><td><asp:Label ID="LBInital" runat="server" /></td></tr>
<tr><td>總支出</td><td><asp:Label ID="LBPayTotal" runat="server" /></td></tr>
<tr><td>總收入</td><td><asp:Label ID="LBInTotal" runat="server" /></td></tr>
<tr><td>未回收</td><td><asp:Label ID="LBUnInTotal" runat="server" /></td></tr>
<tr><td>機動資金</td><td><asp:Label ID="LBMoneyLeft" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
