<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashIn.aspx.vb" Inherits="UI.Cash.Web.FrmCashIn" %>
<%@ Register TagPrefix="CA" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<html>
<head><meta charset="utf-8" /><title>零用金撥入</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td>撥入年度</td><td><asp:TextBox ID="TBCinYear" runat="server" /></td>
<td>撥入編號</td><td><asp:TextBox ID="TBCinNo" runat="server" /></td>
<td>分類</td><td><asp:DropDownList ID="ddl_cashSort" runat="server" /></td></tr>
<tr><td>撥入日期</td><td><asp:TextBox ID="TBCinDate" runat="server" /><CA:Calendar ID="UCDate" runat="server" /></td>
<td>撥入金額</td><td><asp:TextBox ID="TBCinMoney" runat="server" /></td>
<td>撥還年度/編號</td><td><asp:TextBox ID="TBCsmYear" runat="server" /><asp:TextBox ID="TBCsmNo" runat="server" /></td></tr>
<tr><td>備註</td><td colspan="5"><asp:TextBox ID="TBMemo" runat="server" /><input type="button" id="BtnPhrase" runat="server" value="片語" /></td></tr>
</table>
<asp:Button ID="BtnAdd" runat="server" Text="新增" /><asp:Button ID="BtnEdit" runat="server" Text="修改" /><asp:Button ID="BtnDelete" runat="server" Text="刪除" /><asp:Button ID="BtnSave" runat="server" Text="存檔" /><asp:Button ID="BtnCancel" runat="server" Text="取消" /><asp:Button ID="BtnSearch" runat="server" Text="查詢" /><asp:Button ID="BtnPrint" runat="server" Text="列印" /><asp:Button ID="BtnAddInital" runat="server" Text="新增期初撥入" />
<br />
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找撥還編號" onfocus="this.select()" />
<input type="hidden" id="TBFindSql" runat="server" /><input type="hidden" id="TBOrderTxt" runat="server" />
狀態<asp:DropDownList ID="DDLSortStatus" runat="server" AutoPostBack="True"><asp:ListItem Value="1">未撥入</asp:ListItem><asp:ListItem Value="2">已撥入</asp:ListItem></asp:DropDownList>
月份<asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
<asp:ListItem Value="0">全年</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem><asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem><asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem><asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem><asp:ListItem Value="12">12月</asp:ListItem>
</asp:DropDownList>
分類<asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" />
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True">
<Columns>
<asp:ButtonColumn ButtonType="LinkButton" CommandName="Select" Text="選" />
<asp:BoundColumn DataField="csmYear" HeaderText="年度" Visible="False" />
<asp:BoundColumn DataField="cinNo" HeaderText="撥入編號" />
<asp:TemplateColumn HeaderText="撥還批號"><ItemTemplate><asp:Label ID="LBCsmNo" runat="server" Text='<%# Eval("csmBatchNo") %>' ToolTip='<%# Eval("csmNo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="cinDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
<asp:TemplateColumn HeaderText="分類"><ItemTemplate><asp:Label ID="LBSort" runat="server" Text='<%# Eval("csName") %>' ToolTip='<%# Eval("csCode") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="csmMoney" HeaderText="撥還金額" DataFormatString="{0:#,0}" />
<asp:BoundColumn DataField="cinMoney" HeaderText="撥入金額" DataFormatString="{0:#,0}" />
<asp:BoundColumn DataField="cinMemo" HeaderText="備註" />
<asp:BoundColumn DataField="csmADate" Visible="False" DataFormatString="{0:yyyy/MM/dd}" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
