<%@ Control AutoEventWireup="false" Inherits="modedit_SalesHotList" %>
