<%@ Control AutoEventWireup="false" Inherits="modedit_messagecenter" %>
