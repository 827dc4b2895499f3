<%@ Control AutoEventWireup="false" Inherits="modedit_chart" %>
