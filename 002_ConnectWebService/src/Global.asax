<%@ Application Inherits="ConnectWebService.Global" %>
