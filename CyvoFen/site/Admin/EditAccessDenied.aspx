<%@ Page AutoEventWireup="false" Inherits="PortalPage" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Access Denied</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="Banner" runat="server" />
        <div class="AdminPage">
            <h1 class="Head">Access Denied</h1>
            <p class="NormalRed">You do not have permission to edit this part of the portal.</p>
            <p><a href="../DesktopDefault.aspx" class="CommandButton">Back to the portal</a></p>
        </div>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
