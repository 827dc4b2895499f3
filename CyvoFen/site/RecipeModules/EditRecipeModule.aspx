<%@ Page AutoEventWireup="false" Inherits="EditRecipeModule" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Recipe Module Settings</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="SiteHeader" runat="server" />
        <div class="AdminPage">
            <h1 class="Head">Recipe Module Settings</h1>
            <table cellspacing="0" cellpadding="3" border="0">
                <tr><td class="Normal">Recipe system:</td><td><asp:DropDownList id="cmbRecipeSystems" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td class="Normal">Viewer group 1:</td><td><asp:DropDownList id="cmbVG1" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 2:</td><td><asp:DropDownList id="cmbVG2" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 3:</td><td><asp:DropDownList id="cmbVG3" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 4:</td><td><asp:DropDownList id="cmbVG4" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 5:</td><td><asp:DropDownList id="cmbVG5" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 6:</td><td><asp:DropDownList id="cmbVG6" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 7:</td><td><asp:DropDownList id="cmbVG7" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 8:</td><td><asp:DropDownList id="cmbVG8" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 9:</td><td><asp:DropDownList id="cmbVG9" runat="server" /></td></tr>
                <tr><td class="Normal">Viewer group 10:</td><td><asp:DropDownList id="cmbVG10" runat="server" /></td></tr>
            </table>
            <p>
                <asp:LinkButton id="updateButton" runat="server" CssClass="CommandButton" Text="Update" />
                <asp:LinkButton id="cancelButton" runat="server" CssClass="CommandButton" Text="Cancel" />
            </p>
        </div>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
