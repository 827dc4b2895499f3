<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.Signin" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<portal:Title id="SigninTitle" runat="server" />
<table cellspacing="0" cellpadding="2" border="0">
    <tr><td class="Normal">Email:</td></tr>
    <tr><td><asp:TextBox id="email" runat="server" Columns="24" /></td></tr>
    <tr><td class="Normal">Password:</td></tr>
    <tr><td><asp:TextBox id="password" TextMode="Password" runat="server" Columns="24" /></td></tr>
    <tr><td><asp:Button id="SigninBtn" Text="Sign In" runat="server" /></td></tr>
    <tr><td><asp:Label id="Message" CssClass="NormalRed" runat="server" /></td></tr>
</table>
