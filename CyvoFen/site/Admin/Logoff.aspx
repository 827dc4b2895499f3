<%@ Page AutoEventWireup="false" Inherits="ASPNET.StarterKit.Portal.Logoff" %>
