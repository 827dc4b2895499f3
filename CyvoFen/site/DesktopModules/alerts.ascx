<%@ Control AutoEventWireup="false" Inherits="Alerts" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<portal:Title runat="server" />
<div class="Normal">
    From <asp:DropDownList id="StartDate" runat="server" AutoPostBack="true" />
    to <asp:DropDownList id="EndDate" runat="server" AutoPostBack="true" />
</div>
<div id="GridArea" runat="server"><asp:DataGrid id="DataGrid" runat="server" AllowSorting="true" CssClass="Grid" HeaderStyle-CssClass="GridHeader" /></div>
<table cellspacing="0" cellpadding="0" border="0"><tr id="TotalsRow" runat="server"><td><div id="TotalsArea" runat="server"><asp:DataGrid id="TotalsDatagrid" runat="server" ShowHeader="false" CssClass="Grid GridTotals" /></div></td></tr></table>
