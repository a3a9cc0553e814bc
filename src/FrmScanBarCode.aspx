<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmScanBarCode.aspx.vb" Inherits="UI.Cash.Web.FrmScanBarCode" %>
<html>
<head><meta charset="utf-8" /><title>條碼掃描</title>
<script type="text/javascript">
function boxes(){var r=[],a=document.getElementById('DataGrid2').getElementsByTagName('input');
 for(var i=0;i<a.length;i++)if(a[i].type=='checkbox'&&a[i].getAttribute('alt')!=null)r.push(a[i]);return r;}
function checkAll(w){var e=window.event,c=e&&(e.target||e.srcElement),b=boxes(),n=0,m=0;
 for(var i=0;i<b.length;i++){if(c&&b[i].getAttribute('alt')==w&&!b[i].disabled)b[i].checked=c.checked;
  if(b[i].checked){n++;var t=b[i].parentNode;while(t.tagName!='TR')t=t.parentNode;
   var s=t.getElementsByTagName('span');for(var j=0;j<s.length;j++)if(/LBdgMoney(_\d+)?$/.test(s[j].id))m+=parseFloat(s[j].innerHTML.replace(/,/g,''))||0;}}
 document.getElementById('TBCsmCnt').value=n;document.getElementById('TBCsmMoney').value=m;}
window.onload=function(){var f=document.getElementById('txt_infoStream'),k=f.value,o=window.opener;f.value='';
 if(k&&o&&!o.closed){var t=o.document.getElementById('txt_acmWordNum');t.value=k;
  if(o.__doPostBack)o.__doPostBack('txt_acmWordNum','');else t.form.submit();window.close();}};
</script>
</head>
<body>
<form id="form1" runat="server">
分類<asp:DropDownList ID="ddl_SortList" runat="server" />
傳票號碼<asp:TextBox ID="txt_acmWordNum" runat="server" AutoPostBack="True" />
筆數<asp:TextBox ID="TBCsmCnt" runat="server" />金額<asp:TextBox ID="TBCsmMoney" runat="server" />
<asp:Button ID="btn_Input" runat="server" Text="資料匯入" />
<asp:TextBox ID="txt_infoStream" runat="server" style="display:none" />
<asp:Label ID="Label1" runat="server" /><input type="hidden" id="savescrollpos" runat="server" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" AllowPaging="False">
<Columns>
<asp:TemplateColumn><ItemTemplate><input type="checkbox" id="CBdgSelect" runat="server" checked="checked" />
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
<asp:Label ID="labacpPayNo1" runat="server" Visible="False" Text='<%# Eval("acpPayNo1") %>' />
<asp:Label ID="labacvSubNo1" runat="server" Visible="False" Text='<%# Eval("acvSubNo1") %>' />
<asp:Label ID="labOrderFlag" runat="server" Visible="False" Text='<%# Eval("OrderFlag") %>' />
<asp:Label ID="LBdgAcmYear" runat="server" Visible="False" Text='<%# Eval("acmYear") %>' />
<asp:Label ID="LBdgPlnPlanCode" runat="server" Visible="False" Text='<%# Eval("plnPlanCode") %>' />
<asp:Label ID="LBdgUnitNo" runat="server" Visible="False" Text='<%# Eval("UnitNo") %>' />
<asp:Label ID="LBtmpOrderNo" runat="server" Visible="False" Text='<%# Eval("tmpOrderNo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="傳票號碼"><ItemTemplate><asp:LinkButton ID="lbtn_acmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmWordNum") %>' CssClass='<%# Container.ItemIndex %>' OnClick="BtnSetCode_Click" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="計畫"><ItemTemplate><asp:Label ID="lab_plnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="用途別"><ItemTemplate><asp:Label ID="lab_oulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="金額"><ItemTemplate><asp:Label ID="LBdgMoney" runat="server" Text='<%# Eval("acvPassMoney", "{0:#,0}") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="acmWorkUserNo" HeaderText="經辦" />
<asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
