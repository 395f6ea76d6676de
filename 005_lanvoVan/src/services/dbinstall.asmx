<%@ WebService Class="lanvoVan.dbinstall" %>
