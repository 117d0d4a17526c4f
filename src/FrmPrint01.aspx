<%@ Page AutoEventWireup="false" Inherits="Reports.FrmPrint01" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="Stubs.Web" %>
<html>
<head><title>預算控制報表</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td><asp:Label ID="Label2" runat="server" Text="日期" /></td>
    <td><asp:TextBox ID="TBBDate" runat="server" /><ComponentArt:Calendar ID="UCBDate" runat="server" /> ~
        <asp:TextBox ID="TBEDate" runat="server" /><ComponentArt:Calendar ID="UCEDate" runat="server" />
        <asp:CheckBox ID="CBMonthly" runat="server" Text="按月列印" /></td></tr>
<tr style="<%= ShowFlag.GetValue(0) %>"><td><asp:Label ID="Label1" runat="server" Text="組別" /></td><td><asp:DropDownList ID="DDLTeamName" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(1) %>"><td>年度</td><td><asp:DropDownList ID="DDLAcmYear" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(2) %>"><td>預算來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(3) %>"><td>經費門別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(4) %>"><td>經費單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" /></td></tr>
<tr style="<%= ShowFlag.GetValue(5) %>"><td>執行單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(6) %>"><td>控帳業務別</td><td><asp:DropDownList ID="DDLBiz" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(7) %>"><td>承辦人</td><td><asp:TextBox ID="TBStaffName" runat="server" /></td></tr>
<tr style="<%= ShowFlag.GetValue(8) %>"><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" />
    <asp:CheckBoxList ID="CBLPlanLevel" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5</asp:ListItem>
    </asp:CheckBoxList></td></tr>
<tr style="<%= ShowFlag.GetValue(9) %>"><td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" />
    <asp:CheckBoxList ID="CBLOulLevel" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="1">1</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem>
    </asp:CheckBoxList></td></tr>
<tr style="<%= ShowFlag.GetValue(10) %>"><td></td><td><asp:CheckBox ID="CBShowLevel" runat="server" Text="詳列層級" /></td></tr>
<tr style="<%= ShowFlag.GetValue(11) %>"><td>筆數</td><td><asp:TextBox ID="TBMaxRec" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox ID="CBDownLoad" runat="server" Text="下載" Checked="true" />
    <asp:Button ID="BtnPrint" runat="server" Text="列印" /></td></tr>
</table>
</form>
</body>
</html>
