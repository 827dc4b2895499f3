<%@ Control AutoEventWireup="false" Inherits="HotListEditor" %>
<%@ Register TagPrefix="tlk" Namespace="Telerik.WebControls" Assembly="Telerik" %>
<table cellspacing="0" cellpadding="3" border="0">
    <tr valign="top">
        <td>
            <asp:ListBox id="HotListNames" runat="server" AutoPostBack="true" Rows="8" Width="160" /><br />
            <asp:TextBox id="HotListName" runat="server" Columns="16" />
            <asp:LinkButton id="lnkAddHotList" runat="server" CssClass="CommandButton" Text="Add" /><br />
            <asp:LinkButton id="btnCreateDefaultLists" runat="server" CssClass="CommandButton" Text="Create the default lists" />
        </td>
        <td>
            <span class="Normal">Sort by:</span> <asp:TextBox id="SortExpression" runat="server" Columns="20" />
            <asp:LinkButton id="btnUpdateHotList" runat="server" CssClass="CommandButton" Text="Update" />
            <asp:LinkButton id="btnDeleteHotList" runat="server" CssClass="CommandButton" Text="Delete" />
            <tlk:RadTabStrip id="TabStrip2" runat="server">
                <tlk:Tab ID="tbCategories" Text="Categories" runat="server"><asp:CheckBoxList id="Categories" runat="server" RepeatColumns="3" /></tlk:Tab>
                <tlk:Tab ID="tbItems" Text="Items" runat="server"><asp:CheckBoxList id="Items" runat="server" RepeatColumns="4" /></tlk:Tab>
                <tlk:Tab ID="tbSpacer" Enabled="false" runat="server" />
            </tlk:RadTabStrip>
            <asp:PlaceHolder id="debug" runat="server" />
        </td>
    </tr>
</table>
