<%@ Control AutoEventWireup="false" Inherits="Rights_Edit" %>
<%@ Register TagPrefix="portal" TagName="RightsUpdater" Src="Rights_Updater.ascx" %>
<table cellspacing="0" cellpadding="4" border="0" class="Normal">
    <tr valign="top">
        <td>Rights<br /><asp:ListBox id="Rights" runat="server" AutoPostBack="true" Rows="8" Width="160" /><br />
            <asp:LinkButton id="btnAddRights" runat="server" CssClass="CommandButton" Text="New right" /></td>
        <td><portal:RightsUpdater id="RightsUpdater" runat="server" Visible="false" /></td>
        <td><asp:Panel id="RoleRightsPanel" runat="server" Visible="false">Roles granting this right<br />
                <asp:CheckBoxList id="RoleRights" runat="server" /><asp:LinkButton id="btnUpdateRolesWithRight" runat="server" CssClass="CommandButton" Text="Update roles" /></asp:Panel></td>
        <td><asp:Panel id="RoleInferredRightsPanel" runat="server" Visible="false">Roles inferring this right in the organizations they contain<br />
                <asp:CheckBoxList id="RoleInferredRights" runat="server" /><asp:LinkButton id="btnUpdateRolesWithInferredRight" runat="server" CssClass="CommandButton" Text="Update inferring roles" /></asp:Panel></td>
    </tr>
</table>
