<%@ Control AutoEventWireup="false" Inherits="VideoDisplayControl" %>
<asp:Literal id="ltPlayer" runat="server" />
