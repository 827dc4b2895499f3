<%@ Page AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.ManageUsers" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Manage User</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <portal:Banner id="Banner" runat="server" />
        <div class="AdminPage">
            <h1 id="lblTitle" runat="server" class="Head">Manage User</h1>
            <table cellspacing="0" cellpadding="3" border="0">
                <tr>
                    <td class="Normal">Email:</td>
                    <td><asp:TextBox id="Email" runat="server" Columns="30" />
                        <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="Email" Display="Dynamic" CssClass="NormalRed" ErrorMessage="'Email' must not be left blank." /></td>
                </tr>
                <tr>
                    <td class="Normal">Name:</td>
                    <td><asp:TextBox id="FullName" runat="server" Columns="30" /></td>
                </tr>
                <tr>
                    <td class="Normal">Password:</td>
                    <td><asp:TextBox id="Password" runat="server" TextMode="Password" Columns="30" />
                        <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="Password" Display="Dynamic" CssClass="NormalRed" ErrorMessage="'Password' must not be left blank." /></td>
                </tr>
                <tr>
                    <td class="Normal">Confirm Password:</td>
                    <td><asp:TextBox id="ConfirmPassword" runat="server" TextMode="Password" Columns="30" />
                        <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="ConfirmPassword" ControlToCompare="Password" Display="Dynamic" CssClass="NormalRed" ErrorMessage="Password fields do not match." /></td>
                </tr>
                <tr>
                    <td></td>
                    <td><asp:LinkButton id="UpdateUserBtn" runat="server" CssClass="CommandButton" Text="Apply Changes" /></td>
                </tr>
                <tr>
                    <td class="Normal" valign="top">Roles:</td>
                    <td>
                        <asp:DataList id="userRoles" runat="server" DataKeyField="RoleID" RepeatColumns="2">
                            <ItemTemplate><asp:LinkButton runat="server" CommandName="remove" CausesValidation="false" Text="Remove" /> <%# Eval("RoleName") %></ItemTemplate>
                        </asp:DataList>
                        <asp:DropDownList id="allRoles" runat="server" DataTextField="RoleName" DataValueField="RoleID" />
                        <asp:LinkButton id="addExisting" runat="server" CssClass="CommandButton" CausesValidation="false" Text="Add user to this role" />
                    </td>
                </tr>
                <tr>
                    <td class="Normal">Password category:</td>
                    <td>
                        <asp:DropDownList id="cmbPasswordCats" runat="server" AutoPostBack="true" CausesValidation="false" />
                        <asp:ImageButton id="btEditPasswordCat" runat="server" ImageUrl="../images/edit.png" AlternateText="Rename category" ToolTip="Rename category" CausesValidation="false" />
                        <asp:ImageButton id="btDeletePasswordCat" runat="server" ImageUrl="../images/delete.png" AlternateText="Delete category" ToolTip="Delete category" CausesValidation="false" />
                        <asp:TextBox id="txtNewPasswordCat" runat="server" Visible="false" />
                        <asp:LinkButton id="btUpdatePasswordCat" runat="server" CssClass="CommandButton" Visible="false" CausesValidation="false" Text="Update" />
                        <asp:LinkButton id="btCancelPasswordCat" runat="server" CssClass="CommandButton" Visible="false" CausesValidation="false" Text="Cancel" />
                        <asp:LinkButton id="btAddPasswordCat" runat="server" CssClass="CommandButton" CausesValidation="false" Text="Add category" />
                    </td>
                </tr>
                <tr>
                    <td class="Normal">Its user name:</td>
                    <td><asp:TextBox id="txtAltUserName" runat="server" /></td>
                </tr>
                <tr>
                    <td class="Normal">Its password:</td>
                    <td><asp:TextBox id="txtAltPassword" runat="server" />
                        <asp:LinkButton id="addAltUserPassword" runat="server" CssClass="CommandButton" CausesValidation="false" Text="Save credentials" /></td>
                </tr>
            </table>
            <p>
                <asp:LinkButton id="saveBtn" runat="server" CssClass="CommandButton" CausesValidation="false" Text="Save User Changes" />
                <asp:HyperLink id="btBackButton" runat="server" CssClass="CommandButton" NavigateUrl="../DesktopDefault.aspx" Text="Back" />
            </p>
        </div>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
