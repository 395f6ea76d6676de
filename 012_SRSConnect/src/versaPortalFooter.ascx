<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaPortalFooter" %>
