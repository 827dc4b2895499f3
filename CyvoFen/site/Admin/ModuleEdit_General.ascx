<%@ Control AutoEventWireup="false" Inherits="ModuleEdit_General" %>
<table cellspacing="0" cellpadding="3" border="0">
    <tr><td class="Normal">Title:</td><td><asp:TextBox id="moduleTitle" runat="server" Columns="40" /></td></tr>
    <tr><td class="Normal">Cache time (seconds):</td><td><asp:TextBox id="cacheTime" runat="server" Columns="8" />
        <asp:RequiredFieldValidator id="cacheTimeRequired" runat="server" ControlToValidate="cacheTime" Display="Dynamic" CssClass="NormalRed" ErrorMessage="'Cache time' must not be left blank." />
        <asp:CompareValidator id="cacheTimeInteger" runat="server" ControlToValidate="cacheTime" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" ErrorMessage="'Cache time' must be a whole number." /></td></tr>
    <tr><td class="Normal">Show on mobile:</td><td><asp:CheckBox id="showMobile" runat="server" /></td></tr>
    <tr><td class="Normal">Frame:</td><td><asp:CheckBox id="chkIsFrame" runat="server" /></td></tr>
    <tr><td class="Normal">Zoomable:</td><td><asp:CheckBox id="chkZoom" runat="server" /></td></tr>
</table>
