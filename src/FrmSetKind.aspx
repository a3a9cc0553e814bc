<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmSetKind.aspx.vb" Inherits="UI.Cash.Web.FrmSetKind" %>
<html>
<head><meta charset="utf-8" /><title>現金種類人員設定</title></head>
<body>
<form id="form1" runat="server">
種類<asp:DropDownList ID="ddlKind" runat="server" AutoPostBack="True">
<asp:ListItem Value="0">零用金</asp:ListItem><asp:ListItem Value="1">電子支付</asp:ListItem><asp:ListItem Value="2">支付廠商</asp:ListItem>
</asp:DropDownList>
<asp:DropDownList ID="ddl_default_month" runat="server" Visible="False" />
<table>
<tr><td>管理人員</td><td><asp:DropDownList ID="ddl_cskUser" runat="server" /></td></tr>
<tr><td>分類</td><td><asp:DropDownList ID="ddl_Sort" runat="server" /></td></tr>
<tr><td>戶別</td><td><asp:DropDownList ID="ddl_Roster" runat="server" /></td></tr>
<tr><td>單位</td><td><asp:TextBox ID="txt_csuUnit" runat="server" TextMode="MultiLine" /><input type="button" id="BtnOpenUnit" runat="server" value="..." /></td></tr>
<tr><td>代理人</td><td><asp:TextBox ID="txt_cupCskUser" runat="server" TextMode="MultiLine" /><input type="button" id="btnOpenUser" runat="server" value="..." />
<asp:RadioButton ID="rb_UnitPassFlag" runat="server" Text="單位審核" /></td></tr>
</table>
<asp:Button ID="btn_new" runat="server" Text="新增" /><asp:Button ID="btn_edit" runat="server" Text="修改" /><asp:Button ID="btn_delete" runat="server" Text="刪除" /><asp:Button ID="btn_update" runat="server" Text="存檔" /><asp:Button ID="btn_cancel" runat="server" Text="取消" />
<br /><asp:Literal ID="li_gridCnt" runat="server" /><asp:TextBox ID="text_goto" runat="server" AutoPostBack="True" Text="尋找管理人員" onfocus="this.select()" />
<asp:DataGrid ID="grid_Main" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True">
<Columns>
<asp:TemplateColumn HeaderText="選"><ItemTemplate><asp:CheckBox ID="CheckBox1" runat="server" AutoPostBack="True" OnCheckedChanged="CheckBox1_CheckedChanged" CssClass='<%# Container.ItemIndex %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="管理人員" SortExpression="cskUser"><ItemTemplate><asp:Label ID="lab_cskUser" runat="server" Text='<%# Eval("cskUser") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="分類" SortExpression="csCode"><ItemTemplate><asp:Label ID="lab_csCode" runat="server" Text='<%# Eval("csName") %>' ToolTip='<%# Eval("csCode") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="戶別" SortExpression="crCode"><ItemTemplate><asp:Label ID="lab_crCode" runat="server" Text='<%# Eval("crName") %>' ToolTip='<%# Eval("crCode") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="種類" SortExpression="cskKind"><ItemTemplate><asp:Label ID="lab_cskKind" runat="server" Text='<%# Eval("cskKind") %>' ToolTip='<%# Eval("cskKind") %>' /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
