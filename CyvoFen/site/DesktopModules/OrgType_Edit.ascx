<%@ Control AutoEventWireup="false" Inherits="OrgType_Edit" %>
<table cellspacing="0" cellpadding="3" border="0" class="Normal">
    <tr><td>Name:</td><td><asp:TextBox id="Name" runat="server" /></td></tr>
    <tr><td>Code:</td><td><asp:TextBox id="Code" runat="server" /></td></tr>
    <tr><td>Description:</td><td><asp:TextBox id="Description" runat="server" Width="300" /></td></tr>
    <tr><td></td><td><asp:Button id="btnUpdate" runat="server" Text="Update type" />
        <asp:LinkButton id="btnDelete" runat="server" CssClass="CommandButton" Text="Delete type" /></td></tr>
</table>
