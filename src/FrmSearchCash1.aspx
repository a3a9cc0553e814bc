<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmSearchCash1.aspx.vb" Inherits="UI.Cash.Web.FrmSearchCash1" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>撥還查詢</title>
<script type="text/javascript">
function fnVal(id) { return encodeURIComponent(document.getElementById(id).value.replace(/^\s+|\s+$/g, '')); }
// puts the search values in the opener's TBFindSql as a query string (b batch number, n voucher word number, m memo)
// and posts the opener's BtnSearch back
function fnOK() {
  var w = 'b=' + fnVal('TBCsmBatchNo') + '&n=' + fnVal('TBAcmWordNum') + '&m=' + fnVal('TBMemo'), o = window.opener;
  if (o && !o.closed) {
    o.document.getElementById('TBFindSql').value = w;
    if (o.__doPostBack) o.__doPostBack('BtnSearch', ''); else o.document.forms[0].submit();
  }
  window.close();
}
</script>
</head>
<body>
<form id="form1" runat="server">
<table>
  <tr><td>撥還批號</td><td><asp:TextBox ID="TBCsmBatchNo" runat="server" /></td></tr>
  <tr><td>傳票號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td></tr>
  <tr><td>備註</td><td><asp:TextBox ID="TBMemo" runat="server" /></td></tr>
</table>
<input type="button" id="BtnOK" runat="server" value="確定" onclick="fnOK();" />
</form>
</body>
</html>
