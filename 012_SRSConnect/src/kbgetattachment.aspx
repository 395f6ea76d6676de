<%@ Page Language="C#" AutoEventWireup="false" Inherits="quasaTor.kbgetattachment" %>
