<%@ Control AutoEventWireup="false" Inherits="UnitsSelector" %>
<table cellspacing="0" cellpadding="2" border="0" class="Normal">
    <tr><td>Organisation:</td><td><asp:DropDownList id="Orgs" runat="server" /></td></tr>
    <tr><td>Role:</td><td><asp:DropDownList id="Roles" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="btnSelect" Text="Add" runat="server" /></td></tr>
</table>
