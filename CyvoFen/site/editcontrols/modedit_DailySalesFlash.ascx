<%@ Control AutoEventWireup="false" Inherits="modedit_DailySalesFlash" %>
