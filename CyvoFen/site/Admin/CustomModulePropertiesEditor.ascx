<%@ Control AutoEventWireup="false" Inherits="CustomGridEditor" %>
<table cellspacing="0" cellpadding="3" border="0">
    <tr><td class="Normal">Grid width:</td><td><asp:TextBox id="GridWidth" runat="server" Columns="8" /></td></tr>
    <tr><td class="Normal">Grid height:</td><td><asp:TextBox id="GridHeight" runat="server" Columns="8" /></td></tr>
    <tr><td class="Normal">Zoomed grid width:</td><td><asp:TextBox id="GridWidthZoomed" runat="server" Columns="8" /></td></tr>
    <tr><td class="Normal">Zoomed grid height:</td><td><asp:TextBox id="GridHeightZoomed" runat="server" Columns="8" /></td></tr>
</table>
