<%@ Page AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.TabLayout" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<%@ Register TagPrefix="portal" TagName="PaneEditor" Src="PaneEditor.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Tab Layout</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="Banner" runat="server" />
        <div class="AdminPage">
            <h1 class="Head">Tab Layout</h1>
            <table cellspacing="0" cellpadding="4" border="0">
                <tr valign="top">
                    <td class="Normal">Left pane<br /><portal:PaneEditor id="LeftPane" runat="server" /></td>
                    <td class="Normal">Content pane<br /><portal:PaneEditor id="ContentPane" runat="server" />
                        <asp:PlaceHolder id="GridPanes" runat="server" /></td>
                    <td class="Normal">Right pane<br /><portal:PaneEditor id="RightPane" runat="server" /></td>
                </tr>
            </table>
        </div>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
