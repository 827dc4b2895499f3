<%@ Control AutoEventWireup="false" Inherits="Rights_Updater" %>
<table cellspacing="0" cellpadding="3" border="0" class="Normal">
    <tr><td>Name:</td><td><asp:TextBox id="RightsName" runat="server" /></td></tr>
    <tr><td>Code:</td><td><asp:TextBox id="RightsCode" runat="server" /></td></tr>
    <tr><td>Description:</td><td><asp:TextBox id="Description" runat="server" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="chkIsInferrable" runat="server" Text="Can be inferred" /></td></tr>
    <tr><td></td><td><asp:LinkButton id="btnUpdate" runat="server" CssClass="CommandButton" Text="Update Right" />
        <asp:LinkButton id="btnDelete" runat="server" CssClass="CommandButton" Text="Delete right" /></td></tr>
</table>
