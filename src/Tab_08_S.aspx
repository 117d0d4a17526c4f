<%@ Page AutoEventWireup="false" Inherits="Reports.Tab_08_S" %>
<html>
<head><title>繳交表(二)資料勾選</title></head>
<body>
<form id="Form1" runat="server">
用途別 <asp:DropDownList ID="DDLOul" runat="server" AutoPostBack="true" />
<asp:Button ID="BtnSave" runat="server" Text="儲存" />
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateColumn HeaderText="勾選"><ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" />
    <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
    <asp:BoundColumn DataField="acmWordNum" HeaderText="文號" />
    <asp:BoundColumn DataField="WorkDepName" HeaderText="執行單位" />
    <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
    <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
    <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
    <asp:BoundColumn DataField="acvMoney" HeaderText="金額" />
    <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="承辦人" />
    <asp:BoundColumn DataField="acmNo" HeaderText="acmNo" />
    <asp:BoundColumn DataField="acmNo1" HeaderText="acmNo1" />
    <asp:BoundColumn DataField="acmNo2" HeaderText="acmNo2" />
    <asp:BoundColumn DataField="acvNo" HeaderText="acvNo" />
    <asp:BoundColumn DataField="acvNo1" HeaderText="acvNo1" />
    <asp:BoundColumn DataField="acvNo2" HeaderText="acvNo2" />
    <asp:BoundColumn DataField="inspect" HeaderText="inspect" />
    <asp:BoundColumn DataField="acpPayYear" HeaderText="acpPayYear" />
    <asp:BoundColumn DataField="acpPayNo" HeaderText="acpPayNo" />
    <asp:BoundColumn DataField="acvSubNo" HeaderText="acvSubNo" />
    <asp:BoundColumn DataField="acpPayNo1" HeaderText="acpPayNo1" />
    <asp:BoundColumn DataField="acvSubNo1" HeaderText="acvSubNo1" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
