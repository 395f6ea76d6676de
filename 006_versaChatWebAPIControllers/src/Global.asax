<%@ Application Inherits="versaChatWebAPI.Controllers.Global_asax" %>
