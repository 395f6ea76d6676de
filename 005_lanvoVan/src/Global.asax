<%@ Application Inherits="lanvoVan.Global_asax" %>
