<%@ Application Language="C#" Inherits="obsaTix.Global" %>
