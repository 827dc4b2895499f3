<%@ Page AutoEventWireup="false" ValidateRequest="false" Inherits="ASPNET.StarterKit.Portal.DesktopDefault" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="DesktopModules/DesktopPortalBanner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title></title>
    <link href="portal.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript">
        // Opens one module of a tab alone, zoomed, in a pop-up window; args are added to its query.
        function popModule(tabId, moduleId, args, name, width, height, scrollbars) {
            window.open("DesktopDefault.aspx?tabid=" + tabId + "&mid=" + moduleId + (args ? "&" + args : ""), name,
                "width=" + width + ",height=" + height + ",scrollbars=" + scrollbars + ",resizable=yes");
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="Banner" runat="server" />
        <table width="100%" cellspacing="0" cellpadding="4" border="0">
            <tr valign="top">
                <td id="LeftPane" runat="server" class="LeftPane"></td>
                <td class="ContentColumn">
                    <table id="ContentTable" runat="server" width="100%" cellspacing="0" cellpadding="0" border="0">
                        <tr valign="top"><td id="ContentPane" runat="server" class="ContentPane"></td></tr>
                    </table>
                </td>
                <td id="RightPane" runat="server" class="RightPane"></td>
            </tr>
        </table>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
