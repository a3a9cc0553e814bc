<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmTestPar.aspx.vb" Inherits="UI.Cash.Web.FrmTestPar" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>FrmTestPar</title></head>
<body>
<form id="form1" runat="server">
<input type="button" id="Button1" runat="server" value="Button1" />
</form>
</body>
</html>
