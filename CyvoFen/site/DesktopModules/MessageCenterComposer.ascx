<%@ Control AutoEventWireup="false" Inherits="MessageCenterComposer" %>
<%@ Register TagPrefix="tlk" Namespace="Telerik.WebControls" Assembly="Telerik" %>
<%@ Register TagPrefix="portal" TagName="MessageSettings" Src="MessageSettings.ascx" %>
<%@ Register TagPrefix="portal" TagName="RecipientSelector" Src="RecipientSelector.ascx" %>
<tlk:RadTabStrip id="TabStrip1" runat="server">
    <tlk:Tab ID="tbMessage" Text="Message" runat="server"><portal:MessageSettings id="MessageSettings" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbRecipients" Text="Recipients" runat="server"><portal:RecipientSelector id="RecipientSelector" runat="server" /></tlk:Tab>
</tlk:RadTabStrip>
<p><asp:Button id="btnPost" Text="Post" runat="server" /> <asp:Label id="ErrorMessage" runat="server" /></p>
<asp:Panel id="PostedPanel" Visible="false" runat="server" CssClass="Normal"><a href="javascript:if (window.opener) window.opener.location.reload(); window.close();">Close</a></asp:Panel>
