<%@ Control AutoEventWireup="false" Inherits="ModuleEdit_Security" %>
<%@ Register TagPrefix="portal" TagName="Permissions" Src="Permissions_editor.ascx" %>
<table cellspacing="0" cellpadding="3" border="0">
    <tr><td class="Normal" valign="top">Roles that may edit:</td><td><asp:CheckBoxList id="authEditRoles" runat="server" RepeatColumns="2" /></td></tr>
    <tr><td class="Normal" valign="top">Access rights:</td><td><portal:Permissions id="PermissionsEditor" runat="server" /></td></tr>
</table>
