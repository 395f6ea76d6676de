<%@ WebService Language="VB" Class="versaAssetsWebService.VersaAssets" %>
