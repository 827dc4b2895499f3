<%@ Control AutoEventWireup="false" Inherits="MessageCenter" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<%@ Register TagPrefix="portal" TagName="CustomGrid" Src="CustomGrid.ascx" %>
<%@ Register TagPrefix="portal" TagName="Composer" Src="MessageCenterComposer.ascx" %>
<portal:Title id="ModuleTitle" runat="server" />
<asp:Panel id="ViewPanel" runat="server">
    <asp:Panel id="DaysPanel" runat="server" CssClass="Normal">Days back: <asp:DropDownList id="DaysBack" AutoPostBack="true" runat="server" /></asp:Panel>
    <table width="100%" cellspacing="0" cellpadding="2" border="0">
        <tr id="GridRow" runat="server"><td><div id="GridDiv" runat="server"><portal:CustomGrid id="CustomGrid" runat="server" /></div></td></tr>
        <tr id="ResponseRow" visible="false" runat="server">
            <td><asp:Panel id="ResponsePanel" Visible="false" runat="server" CssClass="Normal">
                <asp:Literal id="lblEditLabel" runat="server" /><br />
                <asp:TextBox id="ResponseText" TextMode="MultiLine" Rows="4" Columns="50" runat="server" /><br />
                <asp:Button id="btnReply" Text="Send" runat="server" />
            </asp:Panel></td>
        </tr>
    </table>
</asp:Panel>
<asp:Panel id="ComposePanel" Visible="false" runat="server"><portal:Composer id="Composer" runat="server" /></asp:Panel>
