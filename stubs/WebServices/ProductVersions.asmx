<%@ WebService Class="WebServicesHost.ProductVersions, WebServicesHost" %>
