<%@ Control AutoEventWireup="false" Inherits="MessageCenterEditor" %>
<span class="Normal">Mailbox:</span> <asp:DropDownList id="MailboxList" runat="server" />
