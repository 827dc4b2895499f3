<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.DesktopModuleTitle" %>
<div class="ModuleTitle"><asp:Label id="ModuleTitle" CssClass="Head" runat="server" /> <asp:PlaceHolder id="PlaceHolder" runat="server" /> <asp:HyperLink id="ZoomLink" Text="Zoom" CssClass="CommandButton" runat="server" /></div>
