<%@ WebService Class="ConnectWebService.Service1" %>
