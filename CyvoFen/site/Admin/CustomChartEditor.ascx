<%@ Control AutoEventWireup="false" Inherits="CustomChartEditor" %>
<table cellspacing="0" cellpadding="3" border="0">
    <tr id="Tr13" runat="server"><td id="Td25" runat="server" class="Normal">Chart width:</td><td id="Td26" runat="server"><asp:TextBox id="ChartWidth" runat="server" Columns="8" /></td></tr>
    <tr id="Tr14" runat="server"><td id="Td27" runat="server" class="Normal">Chart height:</td><td id="Td28" runat="server"><asp:TextBox id="ChartHeight" runat="server" Columns="8" /></td></tr>
    <tr id="Tr15" runat="server"><td id="Td29" runat="server" class="Normal">Zoomed width:</td><td id="Td30" runat="server"><asp:TextBox id="ZoomWidth" runat="server" Columns="8" /></td></tr>
    <tr id="Tr16" runat="server"><td id="Td31" runat="server" class="Normal">Zoomed height:</td><td id="Td32" runat="server"><asp:TextBox id="ZoomHeight" runat="server" Columns="8" /></td></tr>
    <tr id="Tr17" runat="server"><td id="Td33" runat="server" class="Normal">Chart text:</td><td id="Td34" runat="server"><asp:TextBox id="ChartText" runat="server" Columns="40" /> <asp:CheckBox id="DisplayLegend" runat="server" Text="Legend" /></td></tr>
    <tr id="Tr18" runat="server"><td id="Td35" runat="server" class="Normal">Custom settings:</td><td id="Td36" runat="server"><asp:TextBox id="CustomSettings" runat="server" TextMode="MultiLine" Rows="4" Columns="40" /></td></tr>
</table>
