<%@ Page AutoEventWireup="false" Inherits="Charter" %>
