<%@ Application Inherits="SRSConnect.Global" %>
