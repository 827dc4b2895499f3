<%@ Control AutoEventWireup="false" Inherits="OrgSelector" %>
<table cellspacing="0" cellpadding="2" border="0">
    <tr valign="bottom">
        <td id="OrgTypeCell" runat="server" class="Normal">Type<br /><asp:DropDownList id="OrgTypes" runat="server" AutoPostBack="true" /></td>
        <td id="OrgRightCell" runat="server" class="Normal">Right<br /><asp:DropDownList id="Rights" runat="server" /></td>
        <td id="OrgCell" runat="server" class="Normal">Organization<br /><asp:DropDownList id="Orgs" runat="server" /></td>
        <td id="OrgRoleCell" runat="server" class="Normal">Role<br /><asp:DropDownList id="Roles" runat="server" /></td>
        <td id="ButtonCell" runat="server"><asp:Button id="btnSelect" runat="server" Text="Add" /></td>
    </tr>
</table>
