<%@ Control AutoEventWireup="false" Inherits="org_mgr" %>
<%@ Register TagPrefix="tlk" Namespace="Telerik.WebControls" Assembly="Telerik" %>
<%@ Register TagPrefix="portal" TagName="OrgTypeEdit" Src="OrgType_Edit.ascx" %>
<%@ Register TagPrefix="portal" TagName="RightsEdit" Src="Rights_Edit.ascx" %>
<%@ Register TagPrefix="portal" TagName="OrgRoleEdit" Src="OrgRole_Edit.ascx" %>
<%@ Register TagPrefix="portal" TagName="OrgUnitMgr" Src="OrgUnit_Mgr.ascx" %>
<%@ Register TagPrefix="portal" TagName="MemberEdit" Src="Member_Edit.ascx" %>
<span class="Head">Organizations</span>
<tlk:RadTabStrip id="tabOrg" runat="server">
    <table cellspacing="0" cellpadding="4" border="0" class="Normal">
        <tr valign="top">
            <td>Organization types<br /><asp:ListBox id="OrgTypes" runat="server" AutoPostBack="true" Rows="8" Width="160" /><br />
                <asp:LinkButton id="btnNewOrgType" runat="server" CssClass="CommandButton" Text="New type" />
                <asp:Panel id="AddOrgTypePanel" runat="server" Visible="false">
                    Name<br /><asp:TextBox id="NewOrgType" runat="server" /><br />
                    Code<br /><asp:TextBox id="NewOrgTypeCode" runat="server" /><br />
                    <asp:DropDownList id="SubOrgType" runat="server" /><br />
                    <asp:LinkButton id="btnAddOrgType" runat="server" CssClass="CommandButton" Text="Add type" />
                    <asp:LinkButton id="btnCancelOrgType" runat="server" CssClass="CommandButton" Text="Cancel" />
                </asp:Panel></td>
            <td><asp:Panel id="RolesPanel" runat="server" Visible="false">Roles<br /><asp:ListBox id="Roles" runat="server" AutoPostBack="true" Rows="8" Width="160" /><br />
                <asp:LinkButton id="btnNewRole" runat="server" CssClass="CommandButton" Text="New role" />
                <asp:Panel id="AddRolePanel" runat="server" Visible="false">
                    Name<br /><asp:TextBox id="NewRole" runat="server" /><br />
                    <asp:LinkButton id="btnAddRole" runat="server" CssClass="CommandButton" Text="Add role" />
                    <asp:LinkButton id="btnCancelRole" runat="server" CssClass="CommandButton" Text="Cancel" />
                </asp:Panel></asp:Panel></td>
            <td><asp:Panel id="OrganizationsPanel" runat="server" Visible="false">Organizations<br /><asp:ListBox id="Orgs" runat="server" AutoPostBack="true" Rows="8" Width="160" /><br />
                <asp:LinkButton id="btnNewOrg" runat="server" CssClass="CommandButton" Text="New organization" />
                <asp:Panel id="AddOrgPanel" runat="server" Visible="false">
                    Name<br /><asp:TextBox id="NewOrg" runat="server" /><br />
                    Code<br /><asp:TextBox id="NewOrgCode" runat="server" /><br />
                    <asp:LinkButton id="btnAddOrg" runat="server" CssClass="CommandButton" Text="Add organization" />
                    <asp:LinkButton id="btnCancelOrg" runat="server" CssClass="CommandButton" Text="Cancel" />
                </asp:Panel></asp:Panel></td>
            <td><asp:Panel id="MembersPanel" runat="server" Visible="false">Members<br /><asp:ListBox id="Members" runat="server" AutoPostBack="true" Rows="8" Width="220" /><br />
                <asp:LinkButton id="btnNewMember" runat="server" CssClass="CommandButton" Text="New member" />
                <asp:LinkButton id="btnRemoveMember" runat="server" CssClass="CommandButton" Text="Remove member" />
                <asp:Panel id="AddMemberPanel" runat="server" Visible="false">
                    <asp:DropDownList id="NewMemberList" runat="server" /><br />
                    <asp:LinkButton id="btnAddMember" runat="server" CssClass="CommandButton" Text="Add member" />
                    <asp:LinkButton id="btnCancelMember" runat="server" CssClass="CommandButton" Text="Cancel" />
                </asp:Panel>
                <portal:MemberEdit id="MemberEdit" runat="server" Visible="false" /></asp:Panel></td>
        </tr>
    </table>
    <tlk:Tab ID="tbOrgType" Text="Organization Type" runat="server"><portal:OrgTypeEdit id="OrgTypeEdit" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbRights" Text="Rights" runat="server"><portal:RightsEdit id="RightsEdit" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbRole" Text="Role Details" runat="server"><portal:OrgRoleEdit id="OrgRoleEdit" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbOrg" Text="Organization Details" runat="server"><portal:OrgUnitMgr id="OrgUnitMgr1" runat="server" /></tlk:Tab>
</tlk:RadTabStrip>
