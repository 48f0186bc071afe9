<%@ Application Inherits="SQLServer.Global" %>
