<%@ Control AutoEventWireup="false" Inherits="OrgUnit_Mgr" %>
<table cellspacing="0" cellpadding="4" border="0" class="Normal">
    <tr valign="top">
        <td><table cellspacing="0" cellpadding="3" border="0" class="Normal">
            <tr><td>Name:</td><td><asp:TextBox id="OrgName" runat="server" /></td></tr>
            <tr><td>Code:</td><td><asp:TextBox id="Code" runat="server" /></td></tr>
            <tr><td>Description:</td><td><asp:TextBox id="Description" runat="server" /></td></tr>
        </table>
        <asp:Panel id="UnitPanel" runat="server"><table cellspacing="0" cellpadding="3" border="0" class="Normal">
            <tr><td>Short name:</td><td><asp:TextBox id="ShortName" runat="server" /></td></tr>
            <tr><td>Comp date:</td><td><asp:TextBox id="CompDate" runat="server" /></td></tr>
            <tr><td>Close date:</td><td><asp:TextBox id="CloseDate" runat="server" /></td></tr>
            <tr><td>Company code:</td><td><asp:TextBox id="CompanyCode" runat="server" /></td></tr>
        </table></asp:Panel>
        <asp:Button id="btnUpdate" runat="server" Text="Update organization" />
        <asp:LinkButton id="btnDelete" runat="server" CssClass="CommandButton" Text="Delete organization" /></td>
        <td><asp:Panel id="MemberOrgsPanel" runat="server">Contains<br /><asp:ListBox id="MemberOrgs" runat="server" Rows="6" Width="160" /><br />
            <asp:LinkButton id="btnRemoveMemberOrg" runat="server" CssClass="CommandButton" Text="Remove" /><br />
            <asp:DropDownList id="NewMemberOrg" runat="server" />
            <asp:LinkButton id="btnAddMemberOrg" runat="server" CssClass="CommandButton" Text="Add" /></asp:Panel></td>
    </tr>
</table>
