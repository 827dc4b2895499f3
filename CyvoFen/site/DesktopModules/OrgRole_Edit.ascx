<%@ Control AutoEventWireup="false" Inherits="OrgRole_Edit" %>
<table cellspacing="0" cellpadding="3" border="0" class="Normal">
    <tr><td>Name:</td><td><asp:TextBox id="Name" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="btnUpdate" runat="server" Text="Update role" />
        <asp:LinkButton id="btnDelete" runat="server" CssClass="CommandButton" Text="Delete role" /></td></tr>
</table>
