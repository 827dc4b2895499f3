<%@ Application Inherits="ASPNET.StarterKit.Portal.Global" %>
