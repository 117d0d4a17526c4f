<%@ Page AutoEventWireup="false" Inherits="Reports.FrmPrint02" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="Stubs.Web" %>
<html>
<head><title>預算流用明細表</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td><asp:Label ID="Label2" runat="server" Text="日期" /></td>
    <td><asp:TextBox ID="TBBDate" runat="server" /><ComponentArt:Calendar ID="UCBDate" runat="server" /> ~
        <asp:TextBox ID="TBEDate" runat="server" /><ComponentArt:Calendar ID="UCEDate" runat="server" /></td></tr>
<tr><td>年度</td><td><asp:DropDownList ID="DDLAcmYear" runat="server" /></td></tr>
<tr><td>經費單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" /></td></tr>
<tr style="<%= strShowFlag.GetValue(0) %>"><td>經費門別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td></tr>
<tr style="<%= strShowFlag.GetValue(1) %>"><td>執行單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
<tr style="<%= strShowFlag.GetValue(2) %>"><td>控帳業務別</td><td><asp:DropDownList ID="DDLBiz" runat="server" /></td></tr>
<tr style="<%= strShowFlag.GetValue(3) %>"><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" /></td></tr>
<tr style="<%= strShowFlag.GetValue(4) %>"><td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
<tr style="<%= strShowFlag.GetValue(5) %>"><td>摘要</td><td><asp:TextBox ID="TBMemo" runat="server" /></td></tr>
<tr><td></td><td><asp:Button ID="BtnPrint" runat="server" Text="列印" /></td></tr>
</table>
</form>
</body>
</html>
