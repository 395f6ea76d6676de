<%@ WebService Class="SRSConnect.type_ahead_contacts" %>
