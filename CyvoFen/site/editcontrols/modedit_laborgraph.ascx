<%@ Control AutoEventWireup="false" Inherits="modedit_laborgraph" %>
