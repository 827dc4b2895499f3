<%@ Control AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.CommitGrid" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<portal:Title runat="server" />
<asp:CheckBox id="UnitCheckbox" runat="server" AutoPostBack="true" Text="Only the units I review" CssClass="Normal" />
<asp:DataGrid id="myDataGrid" runat="server" AutoGenerateColumns="false" CssClass="Grid" HeaderStyle-CssClass="GridHeader">
    <Columns>
        <asp:BoundColumn DataField="UnitNum" HeaderText="Unit" />
        <asp:BoundColumn DataField="Unit_ShortName" HeaderText="Name" />
        <asp:BoundColumn DataField="SalesDate" HeaderText="Sales committed" />
        <asp:BoundColumn DataField="SalesLoaded" HeaderText="Loaded" />
        <asp:BoundColumn DataField="PayrollDate" HeaderText="Payroll committed" />
        <asp:BoundColumn DataField="PayrollLoaded" HeaderText="Loaded" />
    </Columns>
</asp:DataGrid>
