<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.Contacts" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<portal:Title runat="server" />
<asp:DataGrid id="myDataGrid" runat="server" AutoGenerateColumns="false" CssClass="Grid" HeaderStyle-CssClass="GridHeader">
    <Columns>
        <asp:BoundColumn DataField="Name" HeaderText="Name" />
        <asp:BoundColumn DataField="Role" HeaderText="Role" />
        <asp:BoundColumn DataField="Email" HeaderText="E-mail" />
        <asp:BoundColumn DataField="Contact1" HeaderText="Contact 1" />
        <asp:BoundColumn DataField="Contact2" HeaderText="Contact 2" />
    </Columns>
</asp:DataGrid>
