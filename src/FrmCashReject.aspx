<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashReject.aspx.vb" Inherits="UI.Cash.Web.FrmCashReject" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>退回明細</title></head>
<body>
<form id="form1" runat="server">
<asp:DataGrid ID="DGCash" runat="server" />
</form>
</body>
</html>
