<%@ Control AutoEventWireup="false" Inherits="modedit_salesgraph" %>
