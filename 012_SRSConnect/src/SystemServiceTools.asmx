<%@ WebService Class="SRSConnect.SystemServiceTools" %>
