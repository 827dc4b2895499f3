<%@ Control AutoEventWireup="false" Inherits="Permissions_editor" %>
<%@ Register TagPrefix="portal" TagName="RightsSelector" Src="OrgSelector.ascx" %>
<table cellspacing="0" cellpadding="2" border="0">
    <tr>
        <td>
            <asp:DataList id="RightsList" runat="server">
                <ItemTemplate><%# Eval("OrgTypeName") %> : <%# Eval("OrgName") %> : <%# Eval("RightName") %>
                    <asp:LinkButton runat="server" CommandName="remove" Text="Remove" /></ItemTemplate>
            </asp:DataList>
        </td>
    </tr>
    <tr id="EditLinkRow" runat="server"><td><asp:LinkButton id="btnEdit" runat="server" CssClass="CommandButton" Text="Add access right..." /></td></tr>
    <tr id="EditRow" runat="server" visible="false">
        <td><portal:RightsSelector id="RightsSelector" runat="server" />
            <asp:LinkButton id="btnCancel" runat="server" CssClass="CommandButton" Text="Done" /></td>
    </tr>
</table>
