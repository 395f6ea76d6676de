<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.getstream" %>
