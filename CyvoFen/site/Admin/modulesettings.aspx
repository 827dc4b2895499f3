<%@ Page AutoEventWireup="false" Inherits="PortalPage" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<%@ Register TagPrefix="portal" TagName="ModuleConfig" Src="ModuleConfig.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Module Settings</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="Banner" runat="server" />
        <div class="AdminPage">
            <h1 class="Head">Module Settings</h1>
            <portal:ModuleConfig id="ModuleConfig" runat="server" />
        </div>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
