<%@ Control AutoEventWireup="false" Inherits="modedit_alerts" %>
