<%@ Control AutoEventWireup="false" Inherits="RecipientSelector" %>
<%@ Register TagPrefix="portal" TagName="UnitsSelector" Src="UnitsSelector.ascx" %>
<%@ Register TagPrefix="portal" TagName="CustomGrid" Src="CustomGrid.ascx" %>
<portal:UnitsSelector id="UnitsSelector" runat="server" />
<portal:CustomGrid id="RecipientsGrid" runat="server" />
