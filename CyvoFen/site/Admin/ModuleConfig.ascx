<%@ Control AutoEventWireup="false" Inherits="ModuleConfig" %>
<%@ Register TagPrefix="tlk" Namespace="Telerik.WebControls" Assembly="Telerik" %>
<%@ Register TagPrefix="portal" TagName="General" Src="ModuleEdit_General.ascx" %>
<%@ Register TagPrefix="portal" TagName="Security" Src="ModuleEdit_Security.ascx" %>
<%@ Register TagPrefix="portal" TagName="GridEditor" Src="CustomModulePropertiesEditor.ascx" %>
<%@ Register TagPrefix="portal" TagName="ChartEditor" Src="CustomChartEditor.ascx" %>
<%@ Register TagPrefix="portal" TagName="HotListEditor" Src="HotListEditor.ascx" %>
<%@ Register TagPrefix="portal" TagName="MessageCenterEditor" Src="mcedit.ascx" %>
<tlk:RadTabStrip id="TabStrip1" runat="server">
    <tlk:Tab ID="tbModule" Text="General" Enabled="false" Visible="false" runat="server"><portal:General id="General" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbSecurity" Text="Security" Enabled="false" Visible="false" runat="server"><portal:Security id="Security" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbGrid" Text="Grid" Enabled="false" Visible="false" runat="server"><portal:GridEditor id="CustomGridEditor" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbGraph" Text="Graph" Enabled="false" Visible="false" runat="server"><portal:ChartEditor id="CustomChartEditor" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbHotList" Text="Hot Lists" Enabled="false" Visible="false" runat="server"><portal:HotListEditor id="HotListEditor" runat="server" /></tlk:Tab>
    <tlk:Tab ID="tbMessages" Text="Messages" Enabled="false" Visible="false" runat="server"><portal:MessageCenterEditor id="MessageCenterEditor" runat="server" /></tlk:Tab>
</tlk:RadTabStrip>
<p>
    <asp:LinkButton id="ApplyButton" runat="server" CssClass="CommandButton" Text="Apply" />
    <asp:LinkButton id="CloseButton" runat="server" CssClass="CommandButton" CausesValidation="false" Text="Close" />
</p>
<asp:Panel id="ApplyPanel" runat="server" CssClass="Normal">The settings are saved.</asp:Panel>
<asp:Panel id="ClosePanel" runat="server" CssClass="Normal"><a href="../DesktopDefault.aspx" class="CommandButton">Back to the portal</a></asp:Panel>
