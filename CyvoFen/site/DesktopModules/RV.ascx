<%@ Control AutoEventWireup="false" Inherits="ReportsViewer" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<portal:Title runat="server" />
<table cellspacing="0" cellpadding="2" border="0" class="Normal">
    <tr><td>Report:</td><td><asp:DropDownList id="cmbReport" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td><asp:Label id="lblRollup" runat="server" Text="Rollup:" /></td><td><asp:DropDownList id="Rollup" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td><asp:Label id="lblRange" runat="server" /></td><td><asp:DropDownList id="cmbRange" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td><asp:Label id="lblDate1" runat="server" /></td><td><asp:DropDownList id="cmbDate1" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td><asp:Label id="lblDate2" runat="server" /></td><td><asp:DropDownList id="cmbDate2" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td></td><td><asp:LinkButton id="btRunReport" runat="server" CssClass="CommandButton" Text="Run Report" /><asp:HyperLink id="cmdRunReport" runat="server" Visible="false" /></td></tr>
</table>
<asp:DropDownList id="cmbDateToPass" runat="server" Visible="false" />
<asp:Literal id="javaInject" runat="server" />
