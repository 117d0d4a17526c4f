<%@ Page AutoEventWireup="false" EnableEventValidation="false" Inherits="Reports.FrmPrint05" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="Stubs.Web" %>
<html>
<head><title>預算執行報表</title>
<script type="text/javascript">
// Moves the chosen group characters between the lists; ListBox1's order is the group order.
function moveItem(from, to) {
  var f = document.getElementById(from), t = document.getElementById(to), l = document.getElementById('ListBox1'), v = '';
  while (f.selectedIndex >= 0) { var o = f.options[f.selectedIndex]; o.selected = false; t.appendChild(o); }
  for (var i = 0; i < l.options.length; i++) v += l.options[i].value;
  document.getElementById('TBGroupFiled').value = v;
}
</script>
</head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="TBGroupFiled" runat="server" />
<table>
<tr><td><asp:Label ID="Label2" runat="server" Text="日期" /></td>
    <td><asp:TextBox ID="TBBDate" runat="server" /><ComponentArt:Calendar ID="UCBDate" runat="server" /> ~
        <asp:TextBox ID="TBEDate" runat="server" /><ComponentArt:Calendar ID="UCEDate" runat="server" />
        <asp:CheckBox ID="CBMonthly" runat="server" Text="按月列印" Visible="false" /></td></tr>
<tr><td><asp:Label ID="Label1" runat="server" Text="組別" /></td><td><asp:DropDownList ID="DDLTeamName" runat="server" /></td></tr>
<tr><td><asp:Label ID="LBYear" runat="server" Text="年度" /></td><td><asp:DropDownList ID="DDLAcmYear" runat="server" AutoPostBack="true" /></td></tr>
</table>
<table id="TABLE1" runat="server">
<tr><td>可選欄位<br /><asp:ListBox ID="ListBox2" runat="server" SelectionMode="Multiple" Rows="8">
      <asp:ListItem Value="帳">帳</asp:ListItem><asp:ListItem Value="門">門</asp:ListItem><asp:ListItem Value="來">來</asp:ListItem>
      <asp:ListItem Value="預">預</asp:ListItem><asp:ListItem Value="申">申</asp:ListItem><asp:ListItem Value="計">計</asp:ListItem>
      <asp:ListItem Value="用">用</asp:ListItem><asp:ListItem Value="版">版</asp:ListItem><asp:ListItem Value="總">總</asp:ListItem>
      <asp:ListItem Value="承">承</asp:ListItem><asp:ListItem Value="辦">辦</asp:ListItem><asp:ListItem Value="決">決</asp:ListItem>
      <asp:ListItem Value="分">分</asp:ListItem></asp:ListBox></td>
    <td><input type="button" value="&gt;" onclick="moveItem('ListBox2', 'ListBox1')" /><br />
        <input type="button" value="&lt;" onclick="moveItem('ListBox1', 'ListBox2')" /></td>
    <td>群組順序<br /><asp:ListBox ID="ListBox1" runat="server" SelectionMode="Multiple" Rows="8" /></td></tr>
</table>
<table>
<tr><td>預算來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
<tr><td>經費門別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td></tr>
<tr><td>經費單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" /></td></tr>
<tr><td>執行單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
<tr><td>控帳業務別</td><td><asp:DropDownList ID="DDLBiz" runat="server" /></td></tr>
<tr><td>承辦人</td><td><asp:TextBox ID="TBStaffName" runat="server" /></td></tr>
<tr><td>文號</td><td><asp:TextBox ID="TBacmWordNum" runat="server" /></td></tr>
<tr><td>案號</td><td><asp:TextBox ID="TBCaseNo" runat="server" /></td></tr>
<tr><td>摘要</td><td><asp:TextBox ID="TBMemo" runat="server" /></td></tr>
<tr><td><asp:Label ID="LBPayName" runat="server" Text="廠商" /></td><td><asp:TextBox ID="TBPayName" runat="server" /></td></tr>
<tr><td>計畫</td><td><asp:ListBox ID="DDLPlan" runat="server" SelectionMode="Multiple" AutoPostBack="true" /> <asp:CheckBox ID="CBPlanKind" runat="server" Text="顯示類別" />
    <asp:CheckBoxList ID="CBLPlanLevel" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5</asp:ListItem>
    </asp:CheckBoxList></td></tr>
<tr><td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /> <asp:CheckBox ID="CBOulKind" runat="server" Text="顯示類別" />
    <asp:CheckBoxList ID="CBLOulLevel" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="1">1</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem>
    </asp:CheckBoxList></td></tr>
<tr><td></td><td><asp:CheckBox ID="CBShowLevel" runat="server" Text="詳列層級" />
    <asp:CheckBox ID="CBBidMoney" runat="server" Text="決標數" /> <asp:CheckBox ID="CBBidLeft" runat="server" Text="標餘款" />
    <asp:CheckBox ID="CBOffSetLeft" runat="server" Text="沖銷餘額" /> <asp:CheckBox ID="CBCloseLeft" runat="server" Text="結案餘額" />
    <asp:CheckBox ID="CBAccNo" runat="server" Text="會計科目" />
    <asp:CheckBox ID="CBOrderFlag" runat="server" Text="依編號順序" Visible="false" />
    <asp:CheckBox ID="CBMemoType" runat="server" Text="摘要" Visible="false" /></td></tr>
<tr><td>簽證</td><td><asp:DropDownList ID="DDLVisa" runat="server"><asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="0">未簽證</asp:ListItem><asp:ListItem Value="1">已簽證</asp:ListItem></asp:DropDownList>
    付款 <asp:DropDownList ID="DDLPay" runat="server"><asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="0">未付款</asp:ListItem><asp:ListItem Value="1">已付款</asp:ListItem></asp:DropDownList></td></tr>
<tr><td><asp:Panel ID="panIsAuditName" runat="server" Visible="false">審核</asp:Panel></td>
    <td><asp:Panel ID="panIsAudit" runat="server" Visible="false"><asp:DropDownList ID="ddltsbIsAudit" runat="server"><asp:ListItem Value="1">已審核</asp:ListItem><asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="">全部</asp:ListItem></asp:DropDownList></asp:Panel></td></tr>
<tr><td>筆數</td><td><asp:TextBox ID="TBMaxRec" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="CBDownLoad" runat="server" Text="下載" Checked="true" />
    <asp:Button ID="BtnPrint" runat="server" Text="列印" /></td></tr>
</table>
<asp:DataGrid ID="DataGrid1" runat="server" />
</form>
</body>
</html>
