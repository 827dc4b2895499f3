<%@ Control AutoEventWireup="false" Inherits="Chart" %>
<%@ Register TagPrefix="portal" TagName="Title" Src="DesktopModuleTitle.ascx" %>
<%@ Register TagPrefix="chart" Namespace="" Assembly="App" %>
<portal:Title runat="server" />
<chart:CustomChartImage id="CustomChartImage" runat="server" />
