<%@ WebService Class="WebServicesHost.ClientServices, WebServicesHost" %>
