<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Frmsearchmore1.aspx.vb" Inherits="UI.Cash.Web.FrmSearchMore" %>
<html>
<head><meta charset="utf-8" /><title>依傳票號碼查詢</title>
<script type="text/javascript">
if(!('runtimeStyle' in document.documentElement))Object.defineProperty(HTMLElement.prototype,'runtimeStyle',{get:function(){return this.style;}});
function fnGetInfo(v){var o=window.opener;if(o&&!o.closed&&o.fnGetInfo)o.fnGetInfo(v);}
</script>
</head>
<body>
<form id="form1" runat="server">
傳票號碼<asp:TextBox ID="txtAcmWordNum" runat="server" /><asp:Button ID="btnSearch" runat="server" Text="查詢" />
<asp:GridView ID="GV" runat="server" AutoGenerateColumns="False" EnableViewState="False">
<Columns>
<asp:BoundField DataField="csmNo" HeaderText="領用編號" />
<asp:BoundField DataField="csmBatchNo" HeaderText="撥還批號" />
</Columns>
</asp:GridView>
</form>
</body>
</html>
