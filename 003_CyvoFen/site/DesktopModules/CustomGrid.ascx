<%@ Control AutoEventWireup="false" Inherits="CustomGrid" %>
<table cellspacing="0" cellpadding="0" border="0">
    <tr><td><div id="GridArea" runat="server"><asp:DataGrid id="DataGrid" AllowSorting="true" Height="100%" CssClass="Grid" CellPadding="3" runat="server"><HeaderStyle CssClass="GridHeader" /></asp:DataGrid></div></td></tr>
    <tr id="TotalsRow" runat="server"><td><div id="TotalsArea" runat="server"><asp:DataGrid id="TotalsDatagrid" ShowHeader="false" CssClass="Grid" CellPadding="3" runat="server" /></div></td></tr>
</table>
