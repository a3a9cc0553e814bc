<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashReturn.aspx.vb" Inherits="UI.Cash.Web.FrmCashReturn" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>撥還</title>
<script type="text/javascript">
function $i(id) { return document.getElementById(id); }
function fnSrc() { var e = window.event; return e ? (e.target || e.srcElement) : null; }
function fnPost(id) { if (window.__doPostBack) __doPostBack(id, ''); else document.forms[0].submit(); }
// checkboxes of DataGrid2 whose name ends with the given server ID
function fnBoxes(n) {
  var r = [], a = document.getElementsByTagName('input'), re = new RegExp('\\$' + n + '$');
  for (var i = 0; i < a.length; i++) if (a[i].type == 'checkbox' && re.test(a[i].name)) r.push(a[i]);
  return r;
}
// count and sum the ticked lines into TBCsmCnt / TBCsmMoney
function fnSum() {
  var c = 0, m = 0, a = fnBoxes('CBdgSelect');
  for (var i = 0; i < a.length; i++) {
    if (!a[i].checked) continue;
    c++;
    var tr = a[i]; while (tr && tr.tagName != 'TR') tr = tr.parentNode;
    var s = tr.getElementsByTagName('span');
    for (var j = 0; j < s.length; j++) if (/_LBdgMoney(_\d+)?$/.test(s[j].id)) m += parseFloat(s[j].innerHTML.replace(/,/g, '')) || 0;
  }
  $i('TBCsmCnt').value = c; $i('TBCsmMoney').value = Math.round(m * 100) / 100;
}
function fnSync(n, w) {
  var s = fnSrc(), a = fnBoxes(n);
  if (!s) return;
  for (var i = 0; i < a.length; i++) if (a[i].getAttribute('alt') == w && !a[i].disabled) a[i].checked = s.checked;
}
// lines of one voucher are ticked together
function checkSelect(w) { fnSync('CBdgSelect', w); fnSum(); }
function checkSelectPass(w) { fnSync('CBdgPassFlag', w); }
// header select-all (asp:CheckBox may put onclick on its wrapping span)
function fnSelAll(el, n) {
  var c = el.tagName == 'INPUT' ? el : el.getElementsByTagName('input')[0], a = fnBoxes(n);
  for (var i = 0; i < a.length; i++) if (!a[i].disabled) a[i].checked = c.checked;
  if (n == 'CBdgSelect') fnSum();
}
// BtnSearch: hold the submit, FrmSearchCash1 fills TBFindSql and posts BtnSearch back
function fnCallSearchDialog() {
  var e = window.event; if (e && e.preventDefault) e.preventDefault();
  window.open('FrmSearchCash1.aspx', 'SearchCash1', 'width=420,height=240,resizable=yes');
}
// ibtnSearchAcmWordNum: Frmsearchmore1 calls fnGetInfo(csmBatchNo)
function OpenSearchMore(kind) {
  window.open('Frmsearchmore1.aspx?cskKind=' + encodeURIComponent(kind) + '&cnPhase=1&mod=<%= strModFlag %>', 'SearchMore', 'width=520,height=420,scrollbars=yes,resizable=yes');
}
function fnGetInfo(v) { $i('TBSearchSql').value = v; fnPost('TBSearchSql'); }
// ibtn_FromScan: FrmScanBarCode puts a Session key into txt_acmWordNum and posts it back
function fnOpenScan() {
  var v = function (id) { return encodeURIComponent($i(id).value); };
  window.open('FrmScanBarCode.aspx?crCode=' + v('ddl_cashRoster') + '&csCode=' + v('ddl_SortList') + '&csmKind=' + v('txt_csmKind') +
    '&intDefYear=' + v('TBCsmYear') + '&Phase=1&Point=' + v('txt_Point'), 'ScanBarCode', 'width=820,height=600,scrollbars=yes,resizable=yes');
}
</script>
</head>
<body>
<form id="form1" runat="server">
<div>
  月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
    <asp:ListItem Value="0">全年</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem>
    <asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem>
    <asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem>
    <asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem>
    <asp:ListItem Value="12">12月</asp:ListItem>
  </asp:DropDownList>
  分類 <asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" />
  審核 <asp:DropDownList ID="ddl_PassFlag" runat="server" AutoPostBack="True">
    <asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="1">已審核</asp:ListItem>
  </asp:DropDownList>
  <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" />
  撥還批號 <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" />
  <input type="button" id="ibtnSearchAcmWordNum" runat="server" value="傳票號查詢" />
  <% If strShowCashPath <> "" Then %><a href="<%= strShowCashPath %>" target="_blank">保管款概況</a><% End If %>
  <input type="hidden" id="TBFindSql" runat="server" />
  <input type="hidden" id="TBOrderTxt" runat="server" />
  <input type="hidden" id="savescrollpos" runat="server" />
</div>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True">
  <Columns>
    <asp:ButtonColumn ButtonType="LinkButton" CommandName="Select" Text="選" />
    <asp:BoundColumn DataField="csmBatchNo" HeaderText="撥還批號" />
    <asp:BoundColumn DataField="csmNo" HeaderText="序號" />
    <asp:BoundColumn DataField="csmSDate" HeaderText="開始日期" DataFormatString="{0:yyyy/MM/dd}" />
    <asp:BoundColumn DataField="csmEDate" HeaderText="結束日期" DataFormatString="{0:yyyy/MM/dd}" />
    <asp:BoundColumn DataField="csmCnt" HeaderText="筆數" />
    <asp:BoundColumn DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
    <asp:BoundColumn DataField="csmMemo" HeaderText="備註" />
    <asp:TemplateColumn HeaderText="分類"><ItemTemplate><asp:Label ID="LBSort" runat="server" Text='<%# Eval("csCode") %>' ToolTip='<%# Eval("csCode") & "," & Eval("crCode") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="建立者"><ItemTemplate><asp:Label ID="LBCreateUser" runat="server" Text='<%# Eval("csmCreateUser") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="csmPassFlag" HeaderText="會計審核" />
  </Columns>
</asp:DataGrid>
<div>
  <asp:Button ID="BtnAdd" runat="server" Text="新增" />
  <asp:Button ID="BtnEdit" runat="server" Text="修改" />
  <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
  <asp:Button ID="BtnSave" runat="server" Text="儲存" />
  <asp:Button ID="BtnCancel" runat="server" Text="取消" />
  <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
  <asp:Button ID="BtnPrint" runat="server" Text="列印" />
  <asp:Button ID="btnDetailPass" runat="server" Text="逐筆審核" />
  <asp:Button ID="btn_Reload" runat="server" Text="重新讀取" />
  <input type="button" id="ibtn_FromScan" runat="server" value="條碼掃描" onclick="fnOpenScan();" />
  <asp:TextBox ID="txt_acmWordNum" runat="server" AutoPostBack="True" style="display:none" />
  <asp:TextBox ID="txt_csmKind" runat="server" style="display:none" />
  <asp:TextBox ID="txt_Point" runat="server" style="display:none" />
</div>
<table>
  <tr><td>年度</td><td><asp:TextBox ID="TBCsmYear" runat="server" /></td>
      <td>撥還批號</td><td><asp:TextBox ID="TBCsmBatchNo" runat="server" /></td></tr>
  <tr><td>分類</td><td><asp:DropDownList ID="ddl_SortList" runat="server" AutoPostBack="True" /></td>
      <td>戶別</td><td><asp:DropDownList ID="ddl_cashRoster" runat="server" AutoPostBack="True" /></td></tr>
  <tr><td>撥還開始日期</td><td><asp:TextBox ID="TBCsmSDate" runat="server" /><ComponentArt:Calendar ID="UCSDate" runat="server" /></td>
      <td>撥還結束日期</td><td><asp:TextBox ID="TBCsmEDate" runat="server" /><ComponentArt:Calendar ID="UCEDate" runat="server" /></td></tr>
  <tr><td>筆數</td><td><asp:TextBox ID="TBCsmCnt" runat="server" /></td>
      <td>金額</td><td><asp:TextBox ID="TBCsmMoney" runat="server" /></td></tr>
  <tr><td>備註</td><td colspan="3"><asp:TextBox ID="TBMemo" runat="server" /> <input type="button" id="BtnPhrase" runat="server" value="片語" /></td></tr>
  <tr><td>審核</td><td colspan="3"><asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計審核" />
      <asp:CheckBox ID="CBAccUnitPassFlag" runat="server" Text="單位審核" />
      審核日期 <asp:TextBox ID="TXTpassDate" runat="server" /> 傳票 <asp:Label ID="LBFK_VisaNo" runat="server" /></td></tr>
  <tr><td colspan="4"><asp:CheckBox ID="cbCskUser" runat="server" Text="只列本人資料" /> <asp:Label ID="Label1" runat="server" /></td></tr>
</table>
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><asp:CheckBox ID="CBdgSelectAll1" runat="server" onclick="fnSelAll(this,'CBdgSelect')" /></HeaderTemplate>
      <ItemTemplate><input type="checkbox" id="CBdgSelect" runat="server" /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn>
      <HeaderTemplate><asp:CheckBox ID="CBdgSelectAll2" runat="server" onclick="fnSelAll(this,'CBdgPassFlag')" />通過</HeaderTemplate>
      <ItemTemplate><input type="checkbox" id="CBdgPassFlag" runat="server" /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="退回原因">
      <ItemTemplate><asp:TextBox ID="txt_RejectCause" runat="server" Text='<%# Eval("csmRejectCause") %>' /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="傳票號">
      <ItemTemplate><asp:HyperLink ID="linkacmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmWordNum") %>' />
        <asp:LinkButton ID="LBdgAcmWordNum" runat="server" Text="付款" OnClick="BtnSetCode_Click" CssClass='<%# Container.ItemIndex %>' ToolTip='<%# Eval("acmWordNum") %>' /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="金額">
      <ItemTemplate><asp:Label ID="LBdgMoney" runat="server" Text='<%# Eval("acvPassMoney", "{0:#,0.##}") %>' /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="計畫">
      <ItemTemplate><asp:Label ID="lab_plnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="用途別">
      <ItemTemplate><asp:Label ID="lab_oulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="撥還批號">
      <ItemTemplate><asp:Label ID="lbAcpGroupNo" runat="server" Text='<%# Eval("acpGroupNo") %>' />
        <span style="display:none">
          <asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("acmYear") %>' /><asp:Label ID="LBdgAcmNo" runat="server" Text='<%# Eval("acmNo") %>' />
          <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' /><asp:Label ID="LBdgAcmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />
          <asp:Label ID="LBdgAcvNo1" runat="server" Text='<%# Eval("acvNo1") %>' /><asp:Label ID="LBdgAcmNo2" runat="server" Text='<%# Eval("acmNo2") %>' />
          <asp:Label ID="LBdgAcvNo2" runat="server" Text='<%# Eval("acvNo2") %>' /><asp:Label ID="LBdgAcpPayYear" runat="server" Text='<%# Eval("acpPayYear") %>' />
          <asp:Label ID="LBdgAcpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' /><asp:Label ID="LBdgAcvSubNo" runat="server" Text='<%# Eval("acvSubNo") %>' />
          <asp:Label ID="LBdgAcpPayNo1" runat="server" Text='<%# Eval("acpPayNo1") %>' /><asp:Label ID="LBdgAcvSubNo1" runat="server" Text='<%# Eval("acvSubNo1") %>' />
          <asp:Label ID="LBdgAcmNoPrv" runat="server" Text='<%# Eval("acmNoPrv") %>' /><asp:Label ID="LBdgFK_DetailNo" runat="server" Text='<%# Eval("FK_DetailNo") %>' />
          <asp:Label ID="LBdgPlnPlanCode" runat="server" Text='<%# Eval("plnPlanCode") %>' /><asp:Label ID="LBdgUnitNo" runat="server" Text='<%# Eval("UnitNo") %>' />
        </span></ItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
<asp:SqlDataSource ID="sqlds_Unit" runat="server" />
</form>
</body>
</html>
