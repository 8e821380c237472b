<%@ WebService Class="WebServicesHost.FileServices, WebServicesHost" %>
