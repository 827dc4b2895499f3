<%@ Page AutoEventWireup="false" Inherits="Imager" %>
