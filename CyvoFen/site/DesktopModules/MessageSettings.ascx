<%@ Control AutoEventWireup="false" Inherits="MessageSettings" %>
<table cellspacing="0" cellpadding="2" border="0" class="Normal">
    <tr><td>Message:</td><td><asp:TextBox id="MessageBody" TextMode="MultiLine" Rows="6" Columns="40" runat="server" /></td></tr>
    <tr><td>Show from:</td><td><asp:TextBox id="PostFromDate" Columns="12" runat="server" /> till: <asp:TextBox id="PostTillDate" Columns="12" runat="server" /></td></tr>
    <tr><td>Response:</td><td><asp:DropDownList id="ResponseOptions" runat="server" /></td></tr>
</table>
