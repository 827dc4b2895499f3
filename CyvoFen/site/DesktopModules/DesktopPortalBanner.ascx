<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.DesktopPortalBanner" %>
<table class="Banner" width="100%" cellspacing="0" cellpadding="4" border="0">
    <tr>
        <td><asp:Image id="imgLogo" runat="server" /><asp:Label id="siteName" CssClass="SiteTitle" runat="server" /></td>
        <td class="SiteLink" align="right"><asp:Label id="WelcomeMessage" runat="server" /><%= LogoffLink %></td>
    </tr>
    <tr>
        <td colspan="2">
            <asp:DataList id="tabs" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" CssClass="Tabs">
                <ItemTemplate><asp:HyperLink runat="server" CssClass="Tab" NavigateUrl='<%# String.Format("~/DesktopDefault.aspx?tabindex={0}&tabid={1}", Container.ItemIndex, Eval("TabId")) %>' Text='<%# Eval("TabName") %>' /></ItemTemplate>
                <SelectedItemTemplate><asp:HyperLink runat="server" CssClass="Tab SelectedTab" NavigateUrl='<%# String.Format("~/DesktopDefault.aspx?tabindex={0}&tabid={1}", Container.ItemIndex, Eval("TabId")) %>' Text='<%# Eval("TabName") %>' /></SelectedItemTemplate>
            </asp:DataList>
        </td>
    </tr>
    <tr>
        <td class="SiteLink" colspan="2"><asp:PlaceHolder id="AdminControl" runat="server" /></td>
    </tr>
</table>
