<%@ Application Inherits="aspnetFormEmail.Global_asax" %>
