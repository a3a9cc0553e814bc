<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmSearchCash1.aspx.vb" Inherits="UI.Cash.Web.FrmSearchCash1" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>撥還查詢</title>
<script type="text/javascript">
function fnVal(id) { return document.getElementById(id).value.replace(/^\s+|\s+$/g, '').replace(/'/g, "''"); }
// builds the where-fragment (cashMain1 is C1 in the list query), puts it in the opener's TBFindSql
// and posts the opener's BtnSearch back
function fnOK() {
  var w = '', b = fnVal('TBCsmBatchNo'), n = fnVal('TBAcmWordNum'), m = fnVal('TBMemo'), o = window.opener;
  if (b) w += " AND C1.csmBatchNo LIKE '%" + b + "%'";
  if (m) w += " AND C1.csmMemo LIKE '%" + m + "%'";
  if (n) w += " AND EXISTS (SELECT 1 FROM cashDtl1 SD, actMain SM WHERE SD.csmYear=C1.csmYear AND SD.csmNo=C1.csmNo" +
    " AND SM.acmYear=SD.acmYear AND SM.acmNo=SD.acmNo AND SM.acmWordNum LIKE '%" + n + "%')";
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
