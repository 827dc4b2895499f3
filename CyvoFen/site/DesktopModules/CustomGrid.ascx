<%@ Control AutoEventWireup="false" Inherits="CustomGrid" %>
<div id="GridArea" runat="server"><asp:DataGrid id="DataGrid" runat="server" AllowSorting="true" Height="100%" CssClass="Grid" HeaderStyle-CssClass="GridHeader" /></div>
<table cellspacing="0" cellpadding="0" border="0"><tr id="TotalsRow" runat="server"><td><div id="TotalsArea" runat="server"><asp:DataGrid id="TotalsDatagrid" runat="server" ShowHeader="false" CssClass="Grid GridTotals" /></div></td></tr></table>
