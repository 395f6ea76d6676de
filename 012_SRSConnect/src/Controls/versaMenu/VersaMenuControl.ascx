<%@ Control Language="C#" AutoEventWireup="false" Inherits="AlreRen.versaMenuDN4.versaMenuControl" %>
