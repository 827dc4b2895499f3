<%@ Control AutoEventWireup="false" Inherits="Member_Edit" %>
<div class="Normal"><asp:Label id="MemberName" runat="server" /><br /><asp:ListBox id="MemberRoles" runat="server" Rows="4" Width="220" /></div>
