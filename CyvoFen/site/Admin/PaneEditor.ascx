<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.PaneEditor" %>
<table class="PaneEditor" cellspacing="0" cellpadding="2" border="0">
    <tr>
        <td></td>
        <td align="center"><asp:ImageButton id="UpBtn" runat="server" ImageUrl="../images/up.png" AlternateText="Move to the pane above" ToolTip="Move to the pane above" /></td>
        <td></td>
    </tr>
    <tr>
        <td valign="middle"><asp:ImageButton id="LeftBtn" runat="server" ImageUrl="../images/left.png" AlternateText="Move to the pane on the left" ToolTip="Move to the pane on the left" /></td>
        <td><asp:ListBox id="ModulesList" runat="server" Rows="6" Width="200" /></td>
        <td valign="middle"><asp:ImageButton id="RightBtn" runat="server" ImageUrl="../images/right.png" AlternateText="Move to the pane on the right" ToolTip="Move to the pane on the right" /></td>
        <td valign="top">
            <asp:ImageButton id="btnMoveUpInPane" runat="server" ImageUrl="../images/up.png" AlternateText="Move up in the pane" ToolTip="Move up in the pane" /><br />
            <asp:ImageButton id="btnMoveDownInPane" runat="server" ImageUrl="../images/down.png" AlternateText="Move down in the pane" ToolTip="Move down in the pane" /><br />
            <asp:ImageButton id="btnEditModule" runat="server" ImageUrl="../images/edit.png" AlternateText="Module settings" ToolTip="Module settings" /><br />
            <asp:ImageButton id="btnDeleteModule" runat="server" ImageUrl="../images/delete.png" AlternateText="Delete module" ToolTip="Delete module" />
        </td>
    </tr>
    <tr>
        <td></td>
        <td align="center"><asp:ImageButton id="DownBtn" runat="server" ImageUrl="../images/down.png" AlternateText="Move to the pane below" ToolTip="Move to the pane below" /></td>
        <td></td>
    </tr>
    <tr>
        <td></td>
        <td colspan="3">
            <asp:LinkButton id="btnMore" runat="server" CssClass="CommandButton" Text="Pane settings..." />
            <asp:Panel id="ConfigPanel" runat="server" Visible="false">
                <table cellspacing="0" cellpadding="1" border="0">
                    <tr><td class="Normal">Width:</td><td><asp:TextBox id="txtWidth" runat="server" Columns="8" /></td></tr>
                    <tr><td class="Normal">Height:</td><td><asp:TextBox id="txtHeight" runat="server" Columns="8" /></td></tr>
                    <tr><td class="Normal">Align:</td><td><asp:TextBox id="txtAlign" runat="server" Columns="8" /></td></tr>
                    <tr><td class="Normal">VAlign:</td><td><asp:TextBox id="txtVAlign" runat="server" Columns="8" /></td></tr>
                    <tr><td class="Normal">Background:</td><td><asp:TextBox id="txtBGColor" runat="server" Columns="8" /></td></tr>
                    <tr><td class="Normal">If empty:</td><td><asp:DropDownList id="EmptyAction" runat="server" /></td></tr>
                    <tr><td class="Normal">Frame:</td><td><asp:CheckBox id="chkIsFrame" runat="server" /></td></tr>
                </table>
                <asp:LinkButton id="btnUpdate" runat="server" CssClass="CommandButton" Text="Update" />
                <asp:LinkButton id="btnCancel" runat="server" CssClass="CommandButton" Text="Cancel" />
            </asp:Panel>
        </td>
    </tr>
</table>
