<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashReceive.aspx.vb" Inherits="UI.Cash.Web.FrmCashReceive" %>
<%@ Register TagPrefix="CA" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<html>
<head><meta charset="utf-8" /><title>零用金領用</title>
<script type="text/javascript">
function OpenSearchMore(k){window.open('Frmsearchmore1.aspx?cskKind='+encodeURIComponent(k)+'&cnPhase=0','SearchMore','width=500,height=400,scrollbars=yes,resizable=yes');}
function fnGetInfo(v){document.getElementById('TBSearchSql').value=v;__doPostBack('TBSearchSql','');}
function fnOpenScan(){
 function g(i){return encodeURIComponent(document.getElementById(i).value);}
 window.open('FrmScanBarCode.aspx?crCode='+g('ddl_cashRoster')+'&csCode='+g('ddl_SortList')+'&csmKind='+g('txt_csmKind')+'&intDefYear='+g('TBCsmYear')+'&Phase=0&Point=','ScanBarCode','width=800,height=600,scrollbars=yes,resizable=yes');}
function boxes(){var r=[],a=document.getElementById('DataGrid2').getElementsByTagName('input');
 for(var i=0;i<a.length;i++)if(a[i].type=='checkbox'&&a[i].getAttribute('alt')!=null)r.push(a[i]);return r;}
function recount(){var b=boxes(),n=0,m=0;
 for(var i=0;i<b.length;i++)if(b[i].checked){n++;var t=b[i].parentNode;while(t.tagName!='TR')t=t.parentNode;
  var s=t.getElementsByTagName('span');for(var j=0;j<s.length;j++)if(/LBdgMoney(_\d+)?$/.test(s[j].id))m+=parseFloat(s[j].innerHTML.replace(/,/g,''))||0;}
 document.getElementById('TBCsmCnt').value=n;document.getElementById('TBCsmMoney').value=m;}
function checkSelect(w){var e=window.event,c=e&&(e.target||e.srcElement),b=boxes();
 if(c)for(var i=0;i<b.length;i++)if(b[i].getAttribute('alt')==w&&!b[i].disabled)b[i].checked=c.checked;recount();}
function selectAll(el){var c=el.tagName=='INPUT'?el:el.getElementsByTagName('input')[0],b=boxes();
 for(var i=0;i<b.length;i++)if(!b[i].disabled)b[i].checked=c.checked;recount();}
</script>
</head>
<body>
<form id="form1" runat="server">
<span id="spShowCash" runat="server"><% If strShowCashPath <> "" Then %><a href="<%= strShowCashPath %>" target="_blank">零用金概況</a><% End If %></span>
<table>
<tr><td>年度</td><td><asp:TextBox ID="TBCsmYear" runat="server" /></td>
<td>領用編號</td><td><asp:TextBox ID="TBCsmNo" runat="server" /></td>
<td>日期</td><td><asp:TextBox ID="TBCsmDate" runat="server" /><CA:Calendar ID="UCDate" runat="server" /></td></tr>
<tr><td>分類</td><td><asp:DropDownList ID="ddl_SortList" runat="server" AutoPostBack="True" /></td>
<td>戶別</td><td><asp:DropDownList ID="ddl_cashRoster" runat="server" AutoPostBack="True" /></td>
<td>筆數/金額</td><td><asp:TextBox ID="TBCsmCnt" runat="server" /><asp:TextBox ID="TBCsmMoney" runat="server" /></td></tr>
<tr><td>備註</td><td colspan="3"><asp:TextBox ID="TBMemo" runat="server" /><input type="button" id="BtnPhrase" runat="server" value="片語" /></td>
<td>條碼</td><td><asp:TextBox ID="txt_acmWordNum" runat="server" style="display:none" /><input type="button" id="ibtn_FromScan" runat="server" value="條碼掃描" onclick="fnOpenScan()" />
<asp:Button ID="btn_Reload" runat="server" Text="重新計算" /></td></tr>
</table>
<asp:TextBox ID="txt_csmKind" runat="server" style="display:none" />
<asp:Label ID="Label1" runat="server" /><input type="hidden" id="savescrollpos" runat="server" /><asp:HiddenField ID="HiddenField1" runat="server" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" AllowPaging="False" ShowHeader="True">
<Columns>
<asp:TemplateColumn>
<HeaderTemplate><asp:CheckBox ID="CBdgSelectAll1" runat="server" onclick="selectAll(this)" /></HeaderTemplate>
<ItemTemplate><input type="checkbox" id="CBdgSelect" runat="server" />
<asp:Label ID="labacmYear" runat="server" Visible="False" Text='<%# Eval("acmYear") %>' />
<asp:Label ID="labacmNo" runat="server" Visible="False" Text='<%# Eval("acmNo") %>' />
<asp:Label ID="labacvNo" runat="server" Visible="False" Text='<%# Eval("acvNo") %>' />
<asp:Label ID="labacmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' />
<asp:Label ID="labacvNo1" runat="server" Visible="False" Text='<%# Eval("acvNo1") %>' />
<asp:Label ID="labacmNo2" runat="server" Visible="False" Text='<%# Eval("acmNo2") %>' />
<asp:Label ID="labacvNo2" runat="server" Visible="False" Text='<%# Eval("acvNo2") %>' />
<asp:Label ID="labacpPayYear" runat="server" Visible="False" Text='<%# Eval("acpPayYear") %>' />
<asp:Label ID="labacpPayNo" runat="server" Visible="False" Text='<%# Eval("acpPayNo") %>' />
<asp:Label ID="labacvSubNo" runat="server" Visible="False" Text='<%# Eval("acvSubNo") %>' />
<asp:Label ID="labacmNoPrv" runat="server" Visible="False" Text='<%# Eval("acmNoPrv") %>' />
<asp:Label ID="LBIsReturn" runat="server" Visible="False" Text='<%# Eval("IsReturn") %>' />
<asp:Label ID="labOrderFlag" runat="server" Visible="False" Text='<%# Eval("OrderFlag") %>' />
<asp:Label ID="LBdgAcmYear" runat="server" Visible="False" Text='<%# Eval("acmYear") %>' />
<asp:Label ID="LBdgPlnPlanCode" runat="server" Visible="False" Text='<%# Eval("plnPlanCode") %>' />
<asp:Label ID="LBdgUnitNo" runat="server" Visible="False" Text='<%# Eval("UnitNo") %>' /></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="傳票號碼"><ItemTemplate><asp:HyperLink ID="linkacmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmWordNum") %>' />
<asp:LinkButton ID="lbtn_acmWordNum" runat="server" Text="付款" ToolTip='<%# Eval("acmWordNum") %>' CssClass='<%# Container.ItemIndex %>' OnClick="BtnSetCode_Click" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="計畫"><ItemTemplate><asp:Label ID="lab_plnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="用途別"><ItemTemplate><asp:Label ID="lab_oulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="金額"><ItemTemplate><asp:Label ID="LBdgMoney" runat="server" Text='<%# Eval("acvPassMoney", "{0:#,0}") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="傳票"><ItemTemplate><asp:Label ID="lbAcpGroupNo" runat="server" Text='<%# Eval("acpGroupNo") %>' /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<asp:Button ID="BtnAdd" runat="server" Text="新增" /><asp:Button ID="BtnEdit" runat="server" Text="修改" /><asp:Button ID="BtnDelete" runat="server" Text="刪除" /><asp:Button ID="BtnSave" runat="server" Text="存檔" /><asp:Button ID="BtnCancel" runat="server" Text="取消" /><asp:Button ID="BtnSearch" runat="server" Text="查詢" /><asp:Button ID="BtnPrint" runat="server" Text="列印" />
<br />
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找領用編號" onfocus="this.select()" />
<input type="button" id="ibtnSearchAcmWordNum" runat="server" value="依傳票號碼查詢" />
<input type="hidden" id="TBFindSql" runat="server" /><input type="hidden" id="TBOrderTxt" runat="server" />
月份<asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
<asp:ListItem Value="0">全年</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem><asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem><asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem><asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem><asp:ListItem Value="12">12月</asp:ListItem>
</asp:DropDownList>
分類<asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" />
付款方式<asp:DropDownList ID="ddl_PaymentKind" runat="server" AutoPostBack="True"><asp:ListItem Value="">全部</asp:ListItem></asp:DropDownList>
<asp:DropDownList ID="DDLSortDep" runat="server" /><asp:SqlDataSource ID="sqlds_Unit" runat="server" />
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True">
<Columns>
<asp:ButtonColumn ButtonType="LinkButton" CommandName="Select" Text="選" />
<asp:BoundColumn DataField="csmYear" HeaderText="年度" />
<asp:TemplateColumn HeaderText="領用編號"><ItemTemplate><asp:Label ID="LBCsmNo" runat="server" Text='<%# Eval("csmNo") %>' ToolTip='<%# Eval("csmNo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="csmSDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
<asp:TemplateColumn HeaderText="分類"><ItemTemplate><asp:Label ID="LBSort" runat="server" Text='<%# Eval("csName") %>' ToolTip='<%# Eval("csCode") & "," & Eval("crCode") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="csmCnt" HeaderText="筆數" />
<asp:BoundColumn DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
<asp:BoundColumn DataField="csmMemo" HeaderText="備註" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
