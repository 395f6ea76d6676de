<%@ WebService Language="VB" Class="versaSRSWebServices.ReplicationService" %>
