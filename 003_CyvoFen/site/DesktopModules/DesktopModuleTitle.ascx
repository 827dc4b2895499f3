<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.DesktopModuleTitle" %>
<div class="ModuleTitle"><asp:Label id="ModuleTitle" CssClass="Head" runat="server" /> <asp:PlaceHolder id="PlaceHolder" runat="server" /></div>
